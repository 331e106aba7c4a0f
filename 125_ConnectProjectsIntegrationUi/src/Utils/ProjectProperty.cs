using System;

namespace ConnectProjectsIntegration.Ui.Utils
{
    /// <summary>
    /// A named property of a CONNECT project, listed by the association views.
    /// </summary>
    public class ProjectProperty
    {
        public ProjectProperty(string name, object value)
        {
            if (null == name)
            {
                Logging.LogError(Logging.GetMyNameSpace(this), "Invalid parameter 'name' passed to function.");
                throw new ArgumentNullException("name");
            }
            Name = name;
            Value = value;
        }

        public string Name { get; private set; }
        public object Value { get; private set; }
    }
}
