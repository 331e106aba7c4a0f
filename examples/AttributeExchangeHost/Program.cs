// Example host of AttributeExchangeOffice (030), the in-process COM server that the DMS attribute exchange loads for
// Office documents: does the host's part. It creates the server's class AttrExchOfficeDocument, opens the document
// named on the command line with the MIME type of its file name (read-only, or for writing when attributes are to be
// added), prints the attribute definitions and values that the server reads from it, adds the attributes named on
// the command line and closes the document (the server writes what was added).
// The server's interop interfaces are embedded in it (no type library here), so the host calls through them late
// bound, by name, as a COM client calls through IDispatch.
//   AttributeExchangeHost.exe <document> [[<class>/]<name>:<type> ...]
//   (class default CustProperties; type Boolean, Date, String, Float, Double, Int or Long)
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Web;
using AttributeExchangeOffice;

namespace AttributeExchangeHost
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length == 0)
            {
                Console.Error.WriteLine("usage: AttributeExchangeHost.exe <document> [[<class>/]<name>:<type> ...]");
                return 2;
            }
            string path = args[0];
            string mimeType = MimeMapping.GetMimeMapping(path);
            object document = new AttrExchOfficeDocument();
            try
            {
                Call(document, "Open", path, mimeType, args.Length > 1 ? 1 : 0);
            }
            catch (Exception e)
            {
                Console.Error.WriteLine("cannot open " + path + " (" + mimeType + "): " + e.Message);
                return 1;
            }
            Console.WriteLine("opened " + path + " (" + mimeType + ") for " + (args.Length > 1 ? "writing" : "reading"));
            try
            {
                // the definitions by class, then the values that are set
                var definitions = Items(Call(document, "GetAttributeDefinitionCollection"), it => Tuple.Create((string)Call(it, "GetClassName"),
                    Call(it, "GetName") + " " + Call(it, "GetType").ToString().Replace("AttributeType", "")));
                foreach (var byClass in definitions.GroupBy(d => d.Item1))
                    Console.WriteLine("definitions " + byClass.Key + ": " + string.Join(", ", byClass.Select(d => d.Item2)));
                var values = Items(Call(document, "GetAttributeValueCollection"), it => Tuple.Create(Call(it, "GetClassName") + "/" + Call(it, "GetName"),
                    Text(Call(it, "GetValue"))));
                foreach (var value in values.Where(v => v.Item2.Length > 0))
                    Console.WriteLine("value " + value.Item1 + " = " + value.Item2);
                foreach (string attribute in args.Skip(1))
                    Add(document, attribute);
            }
            finally
            {
                Call(document, "Close");
                Console.WriteLine("closed " + path);
            }
            return 0;
        }

        // [<class>/]<name>:<type>: the server adds an attribute of the custom properties' class, none of another.
        static void Add(object document, string attribute)
        {
            int colon = attribute.LastIndexOf(':');
            int slash = attribute.IndexOf('/');
            string className = slash < 0 ? "CustProperties" : attribute.Substring(0, slash);
            string name = colon < 0 ? attribute.Substring(slash + 1) : attribute.Substring(slash + 1, colon - slash - 1);
            string type = colon < 0 ? "String" : attribute.Substring(colon + 1);
            Type types = typeof(AttrExchOfficeDocument).Assembly.GetType("Interop.AttributeExchangeOffice.AttributeType");
            object attributeType;
            try
            {
                attributeType = Enum.Parse(types, "AttributeType" + type, true);
            }
            catch (ArgumentException)
            {
                Console.Error.WriteLine("unknown type " + type + " of " + name);
                return;
            }
            try
            {
                int added = (int)Call(document, "AddAttribute", className, name, attributeType);
                Console.WriteLine("add " + className + "/" + name + " " + type + ": " + (added != 0 ? "added" : "refused"));
            }
            catch (Exception e)
            {
                Console.WriteLine("add " + className + "/" + name + " " + type + ": " + e.Message);
            }
        }

        // A value as its type prints it: a date as a sortable date and time, a number or a flag as the invariant culture writes it.
        static string Text(object value)
        {
            return value is DateTime date ? date.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) : Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        // A collection's items from Begin to End, each read while the iterator stands on it.
        static List<T> Items<T>(object collection, Func<object, T> read)
        {
            var items = new List<T>();
            object end = Call(collection, "End");
            for (object it = Call(collection, "Begin"); (int)Call(it, "Compare", end) == 0; Call(it, "Next"))
                items.Add(read(it));
            return items;
        }

        // Calls a member of the server's interop interfaces by name.
        static object Call(object target, string name, params object[] args)
        {
            MethodInfo method = target.GetType().GetInterfaces()
                .Where(i => i.Namespace == "Interop.AttributeExchangeOffice")
                .Select(i => i.GetMethod(name)).First(m => m != null);
            try
            {
                return method.Invoke(target, args);
            }
            catch (TargetInvocationException e)
            {
                throw e.InnerException;
            }
        }
    }
}
