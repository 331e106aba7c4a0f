/*
 * Watches the two seed-file text boxes of a settings window. Each time their text changes, each
 * box is replaced with a label showing the DMS moniker plus the file name, or restored when there
 * is no moniker. ProcessWindow receives every WPF window the listener reports and does nothing
 * unless both boxes are found. ExportHook sets m_services from outside.
 */
using System;
using System.Windows;
using System.Windows.Ink;
using System.Windows.Controls;
using System.IO;
using System.Windows.Interop;


namespace CivilDataShortcut.Presentation
{
    public class SettingsWindowHook : ReflectionHelper, IWindowHook
    {
        public SettingsWindowHook()
        {
            // A single delegate instance is kept, so that -= removes exactly the handler that +=
            // added.
            m_handler = new TextChangedEventHandler(tb_TextChanged);
        }

        TextBox m_tbWithoutMS;
        TextBox m_tbWithMS;
        TextChangedEventHandler m_handler;
        internal IExportServices m_services;
        
        public void ProcessWindow(Window window)
        {
            TextBox tbWithoutMS = FindChild(window, "tbSeedFileWithoutMicrostation") as TextBox;
            TextBox tbWithMS = FindChild(window, "tbSeedFileWithMicrostation") as TextBox;

            if (tbWithoutMS == null || tbWithMS == null)
            {
                return;
            }

            // Rebinds only when a different box instance appears: it detaches the old box,
            // attaches the new one and refreshes its label at once.
            if (tbWithoutMS != m_tbWithoutMS)
            {
                if (m_tbWithoutMS != null)
                {
                    m_tbWithoutMS.TextChanged -= m_handler;
                }
                
                m_tbWithoutMS = tbWithoutMS;
                m_tbWithoutMS.TextChanged += m_handler;
                this.tb_TextChanged(m_tbWithoutMS, null);
            }

            if (tbWithMS != m_tbWithMS)
            {
                if (m_tbWithMS != null)
                {
                    m_tbWithMS.TextChanged -= m_handler;
                }

                m_tbWithMS = tbWithMS;
                m_tbWithMS.TextChanged += m_handler;
                this.tb_TextChanged(m_tbWithMS, null);
            }

        }

        private void tb_TextChanged(object sender, TextChangedEventArgs e)
        {
            TextBox origin = sender as TextBox;
                
                if(origin != null)
                {

                    string dms_moniker;
                    string file_name;
                    try
                    {
                        dms_moniker = m_services.GetDmsMonikerByFolderPath(origin.Text);
                        file_name = Path.GetFileName(origin.Text);;
                    }
                    catch (ArgumentException)
                    {
                        RemoveChildText(origin.Parent as StackPanel, origin);
                        return;
                    }
                    if (!string.IsNullOrEmpty(dms_moniker))
                    {
                        // The moniker and the file name are joined directly, with no separator
                        // inserted.
                        CreateChildText(origin.Parent as StackPanel, origin, dms_moniker + file_name);
                    }
                    else
                    {
                        RemoveChildText(origin.Parent as StackPanel, origin);
                    }
                    
                }
        }
    }
}
