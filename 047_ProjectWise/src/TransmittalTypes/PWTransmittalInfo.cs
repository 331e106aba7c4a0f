/*
 * Groups a project's identifiers and settings with its transmittals array.
 */
using System;

namespace TransmittalTypes
{
    public class PWTransmittalInfo
    {
        public int ProjectId;

        public Guid? ProjectGuid;

        public PWProjectInfo ProjectSettings;

        public PWTransmittal[] Transmittals;
    }
}
