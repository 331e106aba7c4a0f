/*
 * Two streamers that write a request body to a stream and read a whole response back, one for text
 * and one for raw bytes.
 */
namespace Bentley.CONNECT.Analytics.UploadClient
{
    using Newtonsoft.Json;
    using System.IO;

    internal class TextRequestStreamer : IRequestStreamer<string, string>
    {
        public void WriteBody(string body, Stream stream)
        {
            // Disposing the writer flushes it and also closes the passed stream, so the body is
            // complete once this returns.
            using (StreamWriter writer = new StreamWriter(stream))
            {
                writer.Write(body);
            }
        }

        public string ReadResponse(Stream stream)
        {
            using (StreamReader reader = new StreamReader(stream))
            {
                return reader.ReadToEnd();
            }
        }
    }

    internal class BinaryRequestStreamer : IRequestStreamer<byte[], byte[]>
    {
        public void WriteBody(byte[] body, Stream stream)
        {
            using (BinaryWriter writer = new BinaryWriter(stream))
            {
                writer.Write(body);
            }
        }

        public byte[] ReadResponse(Stream stream)
        {
            using (BinaryReader reader = new BinaryReader(stream))
            {
                MemoryStream memory = new MemoryStream();
                // Copies from the stream's current position to its end, so the caller must
                // position the stream first.
                reader.BaseStream.CopyTo(memory);
                byte[] response = memory.ToArray();

                return response;
            }
        }
    }
}
