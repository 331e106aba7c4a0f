/*
 * Wraps a native buffer of environment records and reads one field of a chosen row per call by
 * passing a fixed property code to the base class numeric or string reader.
 */
using System;

namespace ProjectWise.Environment
{
    public sealed class Buffer : ProjectWise.Buffer
    {
        internal unsafe Buffer() : base(Select(SelectType.Environment))
        {
        }

        /// <summary>
        /// Selects by the given environment id; Environments.Select reads the result at row 0.
        /// </summary>
        internal unsafe Buffer(int env)
            : base(Module1.aaApi_DmsDataBufferSelectById(44, env))
        {
        }

        public Int32 GetId(uint ulIdx)
        {
            return GetNumericProperty(1, ulIdx);
        }

        public Int32 GetTableId(uint ulIdx)
        {
            return GetNumericProperty(2, ulIdx);
        }

        public string GetName(uint ulIdx)
        {
            return GetStringProperty(5, ulIdx);
        }

        public string GetDescription(uint ulIdx)
        {
            return GetStringProperty(6, ulIdx);
        }

        public Int32 GetFlags(uint ulIdx)
        {
            return GetNumericProperty(3, ulIdx);
        }

        public Int32 GetAttributeNumber(uint ulIdx)
        {
            return GetNumericProperty(4, ulIdx);
        }

        /// <summary>
        /// Lists the codes the getters pass; the getters use literal numbers, so editing a value
        /// here does not change what they read.
        /// </summary>
        public enum Property
        {
            Desc = 6,
            AttributeNumber = 4,
            TableId = 2,
            Flags = 3,
            Name = 5,
            Id = 1,
        }
    }
} // namespace ProjectWise.Environment;
