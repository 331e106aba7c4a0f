namespace Bentley.CONNECT.Analytics.ServiceConfigLib
    {
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Security.Cryptography;
    using System.Xml;
    using System.Xml.Linq;
    using UploadPluginCommon;

    public class ConfiguredUploadSource
        {
        /// <summary>
        /// Configured Instance for UploadSource for UploadPlugins
        /// </summary>
        /// <param name="sourceId">Unique identifier for this source</param>
        /// <param name="pluginInstance">IUploadPlugin instance</param>
        /// <param name="maxItemsPerPush">Maximum number of packets to send in one call to PushData</param>
        /// <param name="sourceConfiguration">Plugin Configuration</param>
        /// <param name="publishingSchedule">IList of running schedules for publishing packets to a Cloud Service</param>
        /// <param name="taskSchedules">Additional scheduled things that the plugin wants done (like a daily PetaPoco join analytic)</param>
        public ConfiguredUploadSource(
            Guid sourceId, 
            IUploadPlugin pluginInstance,
            uint maxItemsPerPush,
            XmlElement sourceConfiguration,
            IList<ScheduledRuns> publishingSchedule,
            IDictionary<string, IList<ScheduledRuns>> taskSchedules)
            {
            if (Guid.Empty == sourceId)
                {
                throw new ArgumentException("sourceId must be unique");
                }

            if (null == pluginInstance)
                {
                throw new ArgumentNullException("pluginInstance");
                }

            if (maxItemsPerPush < 1)
                {
                throw new ArgumentException("maxItemsPerPush must be greater than zero");
                }

            if (null == sourceConfiguration)
                {
                throw new ArgumentNullException("sourceConfiguration");
                }

            if (null == publishingSchedule)
                {
                throw new ArgumentNullException("publishingSchedule");
                }

            if (null == taskSchedules)
                {
                throw new ArgumentNullException("taskSchedules");
                }

            SourceId = sourceId;
            PluginInstance = pluginInstance;
            MaxItemsPerPush = maxItemsPerPush;
            SourceConfigurationPlain = MakeDecrypted(sourceConfiguration);
            SourceConfigurationEncrypted = MakeEncrypted(sourceConfiguration);
            PublishingSchedule = publishingSchedule;
            TaskSchedules = taskSchedules;
            }

        public static string ProtectData(string data)
            {
            byte[] entropy = new byte[16];

            using (var rng = RandomNumberGenerator.Create())
                {
                using (var stream = new MemoryStream())
                    {
                    using (var writer = new BinaryWriter(stream))
                        {
                        using (var plainStream = new MemoryStream())
                            {
                            using (var plainTextWriter = new BinaryWriter(plainStream))
                                {

                                rng.GetBytes(entropy);
                                writer.Write(entropy.Length);
                                writer.Write(entropy);

                                plainTextWriter.Write(data);
                                plainTextWriter.Flush();

                                var protectedData = ProtectedData.Protect(
                                    plainStream.ToArray(),
                                    entropy,
                                    DataProtectionScope.LocalMachine);
                                writer.Write(protectedData.Length);
                                writer.Write(protectedData);
                                writer.Flush();

                                var result = Convert.ToBase64String(stream.ToArray());

                                return result;
                                }
                            }
                        }
                    }
                }
            }

        public static string UnprotectData(string data)
            {
            var raw = Convert.FromBase64String(data);

            using (var stream = new MemoryStream(raw))
                {
                using (var reader = new BinaryReader(stream))
                    {
                    var entropy = reader.ReadBytes(reader.ReadInt32());
                    var encryptedProtectedData = reader.ReadBytes(reader.ReadInt32());

                    using (var decryptedStream =
                        new MemoryStream(ProtectedData.Unprotect(encryptedProtectedData,
                            entropy,
                            DataProtectionScope.LocalMachine)))
                        {
                        using (var decryptedReader = new BinaryReader(decryptedStream))
                            {
                            var result = decryptedReader.ReadString();

                            return result;
                            }
                        }
                    }
                }
            }
        /// <summary>
        /// Takes an xml element which may or may not be encrypted and returns a decrypted version
        /// </summary>
        /// <param name="node">The Plugin configuration node to decrypt</param>
        /// <returns>If the xml is not encrypted, it returns the origional xml</returns>
        private XmlElement MakeDecrypted(XmlElement node)
            {
            XmlElement enc = node.SelectSingleNode("encrypted") as XmlElement;
            if (null == enc)
                {
                return node;
                }

            var decrypdata = UnprotectData(enc.InnerText);
            var doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.LoadXml(decrypdata);

            return doc.DocumentElement;
            }

        /// <summary>
        /// Takes an xml element which may or may not be encrypted and returns a encrypted version
        /// </summary>
        /// <param name="node">The xelement to encrypted</param>
        /// <returns>Encrypted version of xelement</returns>
        private XmlElement MakeEncrypted(XmlElement node)
            {
            XmlElement enc = node.SelectSingleNode("encrypted") as XmlElement;
            if (null != enc)
                {
                return node;
                }

            var encText = ProtectData(node.OuterXml);
            XText xt = new XText(encText);
            XElement xe = new XElement("encrypted", xt);
            XElement pluginNode = new XElement(node.Name, xe);

            var doc = new XmlDocument();
            doc.LoadXml(pluginNode.ToString());

            return doc.DocumentElement;
            }

        /// <summary>
        /// Unique identifier for this source
        /// </summary>
        public Guid SourceId { get; private set; }

        /// <summary>
        /// IUploadPlugin instance
        /// </summary>
        public IUploadPlugin PluginInstance { get; private set; }

        /// <summary>
        /// Maximum number of packets to send in one call to PushData
        /// </summary>
        public uint MaxItemsPerPush { get; private set; }

        /// <summary>
        /// IList of running schedules for publishing packets to a Cloud Service
        /// </summary>
        public IList<ScheduledRuns> PublishingSchedule { get; private set; }

        /// <summary>
        /// Additional scheduled things that the plugin wants done (like a daily PetaPoco join analytic)
        /// </summary>
        public IDictionary<string, IList<ScheduledRuns>> TaskSchedules { get; private set; }

        /// <summary>
        /// Plugin Configuration, this is never encrypted
        /// </summary>
        public XmlElement SourceConfigurationPlain { get; private set; }

        /// <summary>
        /// Plugin Configuration
        /// </summary>
        public XmlElement SourceConfigurationEncrypted { get; private set; }
        }
    }
