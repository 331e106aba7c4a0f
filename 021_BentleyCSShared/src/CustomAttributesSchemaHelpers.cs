/*
 * Reads and writes a maximum string length for an EC property, kept as a custom attribute whose
 * class is looked up by name in a static custom-attributes schema. Both methods find that class
 * the same way and throw an environmental exception through the throwing policy when it is
 * missing. The reader returns false instead of throwing when the attribute or its value is absent.
 */
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.Exceptions;

namespace Bentley.CS.Shared
    {
		public static class CustomAttributesSchemaHelpers
		{
			private static string CLASS_STRING_PROPERTY_LENGHT_SPECIFICATION = "StringPropertyLengthSpecification";
			private static string PROP_LENGTH = "Length";

			/// <summary>
			/// On a false result, length stays 0. For example, a property with no such attribute
			/// yields false and 0.
			/// </summary>
			public static bool TryGetStringPropertyLength(IECProperty ecProperty, out long length)
			{
				length = 0;

				IECClass stringPropertyLengthSpecifier = StaticSchemas.ProjectWise_ComponentServices_CustomAttributes[CLASS_STRING_PROPERTY_LENGHT_SPECIFICATION];

				if (null == stringPropertyLengthSpecifier)
					throw ThrowingPolicy.Apply(new EnvironmentalException(string.Format("Unable to find \"StringPropertyLengthSpecifier\" class in \"{0}\" schema.", StaticSchemas.PROJECTWISE_COMPONENTSERVICES_CUSTOMATTRIBUES_SCHEMA_NAME)));

				IECInstance CAInstance = ecProperty.GetCustomAttributes(stringPropertyLengthSpecifier);

				if (null == CAInstance)
				{
					return false;
				}
				else
				{
					// The 'as' cast gives null when the value is not an ECLongValue, which leads
					// to false below.
					ECLongValue lengthPropertyValue = CAInstance.GetPropertyValue(PROP_LENGTH) as ECLongValue;

					if (null == lengthPropertyValue)
						return false;

					return lengthPropertyValue.TryGetLongValue(out length);
						
				}
			}

			public static void SetStringPropertyLength(IECProperty ecProperty, long length)
			{
				IECClass stringPropertyLengthSpecifier = StaticSchemas.ProjectWise_ComponentServices_CustomAttributes[CLASS_STRING_PROPERTY_LENGHT_SPECIFICATION];

				if (null == stringPropertyLengthSpecifier)
					throw ThrowingPolicy.Apply(new EnvironmentalException(string.Format("Unable to find \"StringPropertyLengthSpecifier\" class in \"{0}\" schema.", StaticSchemas.PROJECTWISE_COMPONENTSERVICES_CUSTOMATTRIBUES_SCHEMA_NAME)));

				// Each call builds a new attribute instance and sets its Length before attaching
				// it to the property.
				IECInstance CAInstance = stringPropertyLengthSpecifier.CreateInstance();
				((ECLongValue)CAInstance[PROP_LENGTH]).LongValue = length;

				ecProperty.SetCustomAttribute(CAInstance);
			}
		}
    }
