/*
 * Describes one package field: its name, data type, whether it is required, and an optional value
 * list. The template id and sequence number are fixed at construction and cannot be changed.
 * Callers should test HasTemplateId or HasSequenceNumber before calling the matching getter,
 * because each getter throws ArgumentException when its value is absent.
 */
using System;
using System.Collections.Generic;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public class PackageFieldTemplate
    {
        public string Name;

        public PWViewColumnDataType DataType;

        public bool IsRequired;

        public IList<ValueListEntry> ValueList;

        private readonly Guid? m_templateId;

        private readonly int? m_sequenceNumber;

        public PackageFieldTemplate(Guid? templateId, int? sequenceNumber = null)
        {
            m_templateId = templateId;

            m_sequenceNumber = sequenceNumber;
        }

        public bool HasTemplateId()
        {
            return this.m_templateId != null;
        }

        public Guid GetTemplateId()
        {
            if (this.m_templateId == null)
            {
                throw new ArgumentException(@"TemplateId");
            }

            return this.m_templateId.Value;
        }

        public bool HasSequenceNumber()
        {
            // A negative number counts as absent: -1 gives false and GetSequenceNumber throws,
            // while 0 is valid.
            return this.m_sequenceNumber != null && this.m_sequenceNumber >= 0;
        }

        public int GetSequenceNumber()
        {
            if (!HasSequenceNumber())
            {
                throw new ArgumentException(@"SequenceNumber");
            }

            return this.m_sequenceNumber.Value;
        }
    }
}
