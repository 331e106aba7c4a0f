/*
 * Creates one NotificationMsgBox control on the first read of Instance. The same step binds a
 * delegate to that instance's ShowMsgBox and allocates a three-slot argument array, one slot each
 * for the delegate's text, title and icon parameters.
 */
using System;
using System.Windows.Forms;

namespace PWRevitIntegr
{
    public partial class NotificationMsgBox : Control
    {
        private static NotificationMsgBox m_pInstance = null;
        public static NotificationMsgBox Instance
        {
            get
            {
                if (null == m_pInstance)
                {
                    m_pInstance = new NotificationMsgBox();
                    m_pShowMsgBoxDelegate = new ShowMsgBoxDelegate(m_pInstance.ShowMsgBox);
                    m_arrArgs = new Object[3];
                }

                return m_pInstance;
            }
        }

        private delegate void ShowMsgBoxDelegate(String sText, String sTitle, MessageBoxIcon eIcon);
        private static ShowMsgBoxDelegate m_pShowMsgBoxDelegate = null;
        private static Object[] m_arrArgs = null;
    }
}
