/*
 * Registers the "sfm" and "dmssessionfilemanager" commands, which both toggle one palette set
 * hosting the session file manager control. The palette set is created lazily on first use, only
 * when DMS is enabled. Its Save handler writes the current visibility to the global configuration
 * under ExtApp's property name.
 */
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Windows;
using Autodesk.AutoCAD.ApplicationServices;
using System;
using System.Windows.Forms;
using System.Drawing;

using SessionFileMgr;

namespace ODMAManagedArx
{
    public class SessionFileManagerPallete
    {
        private static SessionFileManagerPallete Instance = new SessionFileManagerPallete();
        public static PaletteSet ps;

        [CommandMethod("dmssessionfilemanager")]
        public static void dmssessionfilemanager()
        {
            Sfm();
        }

        [CommandMethod("sfm")]
        public static void Sfm()
        {
            // When DMS is disabled the command does nothing and no palette is created.
            if (!odmaClient.GetDmsEnabled())
            {
                return;
            }

            if (ps == null)
            {

                // The fixed GUID gives the palette set a stable identity across sessions.
                ps = new PaletteSet("dmssessionfilemanager", new Guid("1C38113B-4180-4d8d-9869-0B1B7FF21E2A"));
                ps.Save += new PalettePersistEventHandler(ps_Save);
                ps.Style = PaletteSetStyles.ShowPropertiesMenu | PaletteSetStyles.ShowAutoHideButton | PaletteSetStyles.ShowCloseButton | PaletteSetStyles.UsePaletteNameAsTitle;
                ps.MinimumSize = new System.Drawing.Size(300, 300);

                ps.Name = SessionFileMgr.SFMFactory.getSFMnet().GetName();
                // The factory result is cast through object so it can be hosted and docked as a
                // WinForms control.
                Control c = (Control)(object)SessionFileMgr.SFMFactory.getSFMnet();
                c.Dock = DockStyle.Fill;
                ps.Add(c.Text, c);
            }
            // Each run of the command flips visibility, so a second run hides the palette.
            ps.Visible = !ps.Visible;
        }

        static void ps_Save(object sender, PalettePersistEventArgs e)
        {
            IConfigurationSection config = Autodesk.AutoCAD.ApplicationServices.Core.Application.UserConfigurationManager.OpenGlobalSection();
            config.WriteProperty(ExtApp.s_sShowSFMPropperty, ps.Visible);
        }
    }
}
