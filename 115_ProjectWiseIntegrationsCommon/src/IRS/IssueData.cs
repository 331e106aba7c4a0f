/*
 * A typed view over an issue Instance reads and writes fixed keys in its properties dictionary:
 * subject, container id, status and two bounding box corners. Each accessor works directly on the
 * wrapped dictionary, so changes appear in the Instance and in its JSON. Corners are stored as
 * nested dictionaries with x, y and z entries and are read back as Point3D. A missing corner reads
 * as Point3D.NotSet, and Cube combines the two corners.
 */
using System.Collections.Generic;
using System.Web.Script.Serialization;

namespace ProjectWise.Integrations.Common.IRS
{
    public class IssueData : InstanceAdapterBase
    {
        public IssueData(Instance instance)
        {
            _instance = instance;
        }

        /// <summary>
        /// Creates an issue with no class, schema or id, whose properties hold only the source's
        /// _Classification and _Discipline values. The source must have both keys or
        /// KeyNotFoundException is thrown.
        /// </summary>
        public static IssueData NewOfType(IssueData issue)
        {
            var inst = new Instance();
            inst.properties = new Dictionary<string, object>();
            inst.properties["_Classification"] = issue.Instance.properties["_Classification"];
            inst.properties["_Discipline"] = issue.Instance.properties["_Discipline"];
            return new IssueData(inst);
        }

        /// <summary>
        /// Overwrites the Status property; this code does not check the value against any set of
        /// states.
        /// </summary>
        public void SetState(string stateName)
        {
            _instance.properties["Status"] = stateName;
        }

        /// <summary>
        /// A missing key or a non-string value reads as null.
        /// </summary>
        public string Subject
        {
            get { 
                object val;
                _instance.properties.TryGetValue("_Subject", out val);
                return val as string;
            }
            set { 
                _instance.properties["_Subject"] = value;
            }
        }

        /// <summary>
        /// Stored under the _ContainerId key.
        /// </summary>
        public string ModelName
        {
            get
            {
                object val;
                _instance.properties.TryGetValue("_ContainerId", out val);
                return val as string;
            }
            set
            {
                _instance.properties["_ContainerId"] = value;
            }
        }

        private Point3D ToPoint(Dictionary<string, object> point)
        {
            return new Point3D() { X = System.Convert.ToDouble(point["x"]), Y = System.Convert.ToDouble(point["y"]), Z = System.Convert.ToDouble(point["z"]) };
        }

        private Dictionary<string, object> FromPoint(Point3D point)
        {
            return new Dictionary<string, object>{{"x", point.X},{"y", point.Y},{"z", point.Z}};
        }

        public Point3D MinPoint
        {
            get
            {
                // Only a missing key gives NotSet; a value that is present but is not a dictionary
                // reaches ToPoint as null.
                if (!_instance.properties.ContainsKey("BBoxLowElement"))
                {
                    return Point3D.NotSet;
                }
                return this.ToPoint(_instance.properties["BBoxLowElement"] as Dictionary<string, object>);
            }
            set
            {
                _instance.properties["BBoxLowElement"] = this.FromPoint(value);
            }
        }

        public Point3D MaxPoint
        {
            get
            {
                if (!_instance.properties.ContainsKey("BBoxHighElement"))
                {
                    return Point3D.NotSet;
                }
                return this.ToPoint(_instance.properties["BBoxHighElement"] as Dictionary<string, object>);
            }
            set
            {
                _instance.properties["BBoxHighElement"] = FromPoint(value);
            }
        }

        /// <summary>
        /// Reads the two corners separately, so one can be NotSet while the other holds a point;
        /// the setter writes both corners.
        /// </summary>
        public Cube Cube
        {
            get
            {
                return new Cube { Min = MinPoint, Max = MaxPoint };
            }
            set
            {
                MinPoint = value.Min;
                MaxPoint = value.Max;
            }
        }
    }
}
