/*
 * Parses and formats a '|'-separated cloud document id made of a visual path, a project GUID and a
 * model GUID.
 */
using System;

namespace ProjectPlugin.Cloud
{
    public class CloudDocId
    {
        const char separator = '|';

        public string VisualPath { get; set; }
        public Guid ProjectGuid { get; set; }
        public Guid ModelGuid { get; set; }

        public CloudDocId()
        {

        }
        /// <summary>
        /// Tokens beyond the third are ignored, and missing GUID tokens leave Guid.Empty.
        /// </summary>
        public CloudDocId(string id)
        {
            var tokens = id.Split(separator);
            this.VisualPath = tokens[0];
            if (tokens.Length > 1)
                ProjectGuid = Guid.Parse(tokens[1]);
            if (tokens.Length > 2)
                ModelGuid = Guid.Parse(tokens[2]);
        }

        public override string ToString()
        {
            // All three fields are always written, so an id parsed from fewer tokens comes back
            // with Guid.Empty filled in.
            return $"{this.VisualPath}{separator}{ProjectGuid}{separator}{ModelGuid}";
        }
    }
}
