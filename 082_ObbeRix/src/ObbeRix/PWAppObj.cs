using System;

namespace ObbeRix
{
internal class PWAppObj: IComparable
		{
			private int m_appID;			
			private string m_appName;

			public PWAppObj(System.Int32 appID, string appName)            
			{					
				m_appID = appID;
				m_appName = appName;
			}

			/// <summary>
			/// override the display string of pw applicaton object, so that
			/// the combo box is displayed correctly.
			/// </summary>
			/// <returns></returns>
			public override string ToString()
            {				
				return m_appName;
			}
    
            public virtual int CompareTo(object obj)            
            {				
				return m_appName.CompareTo(obj.ToString());
			}
    
            public int getAppID()            
            {				
				return m_appID;
			}
		}
}
