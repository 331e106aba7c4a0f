/*
 * Turns one column-definition row instance into a display column. It reads the order, width,
 * alignment, field name and label properties by name and keeps the row's mapped-property array. It
 * then builds a visible, read-only FieldDisplayInfo that carries a priority attribute derived from
 * the order.
 */
using Bentley.EC.Presentation.View;
using Bentley.ECObjects.UI;
using Bentley.ECObjects.Instance;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    internal class CachedColumn
    	{
    	internal ECArrayValue	        Mappings;
    	internal FieldDisplayInfo	    FieldInfo;
    							
    	internal CachedColumn (IECInstance row)
    		{                        
            int order = row["OrderNumber"].IntValue; 
            int width = row["Width"].IntValue;  
            
            ECAlign align = ECAlign.Left;
            // The cast with as leaves Mappings null when the property value is not an
            // ECArrayValue, rather than throwing.
            Mappings = row["MappedPropertyArray"] as ECArrayValue;
            
            // Alignment codes 0, 1 and 2 map to Left, Right and Center; any other code keeps the
            // Left set above.
            switch (row["Alignment"].IntValue)
                {
                case 0: 
                    align = ECAlign.Left; 
                    break;
                    
                case 1: 
                    align = ECAlign.Right; 
                    break;
                    
                case 2: 
                    align = ECAlign.Center; 
                    break;
                }                      
    
    		FieldInfo = new FieldDisplayInfo ();
    		FieldInfo.Name					=	row["FieldName"].StringValue;
    		FieldInfo.Label					=	row["Name"].StringValue;
    		FieldInfo.Visible				=	true;
            FieldInfo.Align                 =   align;
    		FieldInfo.Width					=	width;
    		FieldInfo.ReadOnly				=	true;
    
            // Priority is 5000 minus the order number, so earlier columns get larger values; for
            // example, order 3 gives 4997.
            IECInstance    priority = ECPropertyPane.CreatePriorityAttribute (5000-order);
    		// Replacing an existing entry under the attribute's class name avoids a duplicate-key
    		// failure from Add.
    		if (FieldInfo.CustomAttributes.ContainsKey (priority.ClassDefinition.Name))
    		    FieldInfo.CustomAttributes[priority.ClassDefinition.Name]	 =	priority;
            else
    		    FieldInfo.CustomAttributes.Add (priority.ClassDefinition.Name, priority);
    		}
        }
    }
