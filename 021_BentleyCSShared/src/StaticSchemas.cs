using Bentley.ECObjects.Schema;

namespace Bentley.CS.Shared
    {
		/// <summary>
		/// The schemas that the component services plug-ins carry with them.
		/// </summary>
		public static class StaticSchemas
		{
			public const string PROJECTWISE_COMPONENTSERVICES_CUSTOMATTRIBUES_SCHEMA_NAME = "ProjectWise_ComponentServices_CustomAttributes";

			private static IECSchema s_customAttributes;

			/// <summary>
			/// The custom attributes schema: StringPropertyLengthSpecification (Length) gives a string property's length.
			/// </summary>
			public static IECSchema ProjectWise_ComponentServices_CustomAttributes
			{
				get
				{
					if (null == s_customAttributes)
					{
						ECSchema schema = new ECSchema(PROJECTWISE_COMPONENTSERVICES_CUSTOMATTRIBUES_SCHEMA_NAME, 1, 0);
						ECClass lengthSpecification = new ECClass("StringPropertyLengthSpecification");
						lengthSpecification.Add(new ECProperty("Length", Bentley.ECObjects.ECObjects.LongType));
						schema.AddClass(lengthSpecification);
						s_customAttributes = schema;
					}
					return s_customAttributes;
				}
			}
		}
    }
