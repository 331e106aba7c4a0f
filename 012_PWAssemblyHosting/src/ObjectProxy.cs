/*
 * Loads a plugin assembly from a file under the hosting library's folder, creates one instance of
 * a named type from it, and then reaches that instance only by name through reflection. Each call
 * looks up the member on the instance's runtime type at call time, so callers pass method, field
 * and property names as strings. The Subscribe overloads hand a delegate to a named method of the
 * instance, and the typed getters convert the raw value to the requested type.
 */
using System;
using System.IO;
using System.Reflection;

namespace PWAssemblyHosting
{
    public class ObjectProxy
    {
        public object Instance { get;  }
        public ObjectProxy(string assemblyName, string type, string dir) 
        {
            // The base folder is the one holding the assembly of PWAppDomainManager, not the
            // current directory; dir, when given, is a subfolder of it.
            string assemblyPath = typeof(PWAppDomainManager).Assembly.Location;
            var path = Path.GetDirectoryName(assemblyPath);

            var pluginsDir = dir == null ? path : Path.Combine(path, dir); 

            var fullAssemblyName = Path.Combine(pluginsDir, assemblyName);
            
            // The whole file is read and the assembly is loaded from the bytes, so the loaded
            // assembly has no file location of its own.
            Byte[] assemblyBytes = File.ReadAllBytes(fullAssemblyName); 
            var assembly = Assembly.Load(assemblyBytes);
            // type must be a name GetType can find in that assembly, namespace included; if it is
            // not found GetType returns null and CreateInstance throws. The type needs a public
            // parameterless constructor.
            Instance = Activator.CreateInstance(assembly.GetType(type)); 
        }

        public void InvokeMethod(string method, object[] parameters)
        {
            var type = Instance.GetType();
            // GetMethod by name alone returns null for an unknown name and throws
            // AmbiguousMatchException when the name is overloaded.
            var methodInfo = type.GetMethod(method);
            methodInfo.Invoke(Instance, parameters);
        }

        public T InvokeMethod<T>(string method, object[] parameters)
        {
            var type = Instance.GetType();
            var methodInfo = type.GetMethod(method);
            var returnValue = methodInfo.Invoke(Instance, parameters);
            // For example, a method returning int 5 asked for as long yields 5L; a null result
            // asked for as a value type throws.
            return (T)Convert.ChangeType(returnValue, typeof(T));
        }

        public T GetFieldValue<T>(string field)
        {
            var type = Instance.GetType();
            var valueFromField = type.GetField(field).GetValue(Instance);
            // A value that already is a T is returned as is, so types Convert.ChangeType cannot
            // handle still work here; only other values are converted.
            return valueFromField is T ? (T)valueFromField : (T)Convert.ChangeType(valueFromField, typeof(T));
        }

        public void SetFieldValue<T>(string field, T value)
        {
            var type = Instance.GetType();
            type.GetField(field).SetValue(Instance, value);
        }

        public T GetPropertyValue<T>(string property)
        {
            var type = Instance.GetType();
            var valueFromProperty = type.GetProperty(property).GetValue(Instance, null);
            return (T)Convert.ChangeType(valueFromProperty, typeof(T));
        }

        public void SetPropertyValue<T>(string property, T value)
        {
            var type = Instance.GetType();
            type.GetProperty(property).SetValue(Instance, value);
        }


        /// <summary>
        /// The named method must take exactly one parameter that accepts the delegate, which is
        /// passed as the only argument.
        /// </summary>
        public void Subscribe(Action eventHandler, string methodName)
        {
            var type = Instance.GetType();
            var methodInfo = type.GetMethod(methodName);
            methodInfo.Invoke(Instance, new object[] { eventHandler });
        }

        public void Subscribe<T>(Action<T> eventHandler, string methodName)
        {
            var type = Instance.GetType();
            var methodInfo = type.GetMethod(methodName);
            methodInfo.Invoke(Instance, new object[] { eventHandler });
        }

        public void Subscribe<T,U>(Action<T,U> eventHandler, string methodName)
        {
            var type = Instance.GetType();
            var methodInfo = type.GetMethod(methodName);
            methodInfo.Invoke(Instance, new object[] { eventHandler });
        }

        public void Subscribe<T, U, V>(Action<T, U, V> eventHandler, string methodName)
        {
            var type = Instance.GetType();
            var methodInfo = type.GetMethod(methodName);
            methodInfo.Invoke(Instance, new object[] { eventHandler });
        }
    }
}
