/*
 * These are message shapes that carry a "type" string and a "data" payload. WebMessageIn is an
 * Instance whose properties dictionary holds both entries. WebMessageOut keeps them in a private
 * dictionary and exposes them as messageType and data. ServiceResponse only holds the request,
 * inputs and result dictionaries.
 */
using System;
using System.Collections.Generic;

namespace ProjectWise.Integrations.Common.IRS
{
    public class ServiceResponse
    {
        public Dictionary<string, object> request { get; set; }
        public Dictionary<string, object> inputs { get; set; }
        public Dictionary<string, object> result { get; set; }
    }

   public class WebMessageIn : Instance
    {
        /// <summary>
        /// Properties start as an empty dictionary, so Type and Data can be used straight away.
        /// </summary>
        public WebMessageIn()
        {
            properties = new Dictionary<string, object>();
        }
        public string Type
        {
            get
            {
                object val;
                properties.TryGetValue("type", out val);
                return val as string;
            }
            set
            {
                properties["type"] = value;
            }
        }

        /// <summary>
        /// Returns null unless the stored value is an Instance object; a plain dictionary stored
        /// under "data" reads as null.
        /// </summary>
        public Instance Data
        {
            get
            {
                object val;
                properties.TryGetValue("data", out val);
                return val as Instance;
            }
            set
            {
                properties["data"] = value;
            }
        }
    }

    public class WebMessageOut
    {
        Dictionary<string, object> properties = new Dictionary<string, object>();
        /// <summary>
        /// Stores the instance's own properties dictionary, not a copy, so later edits to it show
        /// up in the message; a null instance throws NullReferenceException.
        /// </summary>
        public WebMessageOut(string msgType, Instance dataInst)
        {
            properties["type"] = msgType;
            properties["data"] = dataInst.properties;
        }

        public WebMessageOut(string msgType, Dictionary<string, object> data)
        {
            properties["type"] = msgType;
            properties["data"] = data;
        }

        public string messageType
        {
            get
            {
                object val;
                properties.TryGetValue("type", out val);
                return val as string;
            }
            set
            {
                properties["type"] = value;
            }
        }   

        /// <summary>
        /// Returns null when the stored data is not a Dictionary&lt;string, object&gt;.
        /// </summary>
        public Dictionary<string, object> data
        {
            get
            {
                object val;
                properties.TryGetValue("data", out val);
                return val as Dictionary<string, object>;
            }
            set
            {
                properties["data"] = value;
            }
        }
    }
}
