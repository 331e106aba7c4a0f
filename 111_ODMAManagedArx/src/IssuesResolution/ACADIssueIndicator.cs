/*
 * Describes an issue indicator whose type tag is "/ACAD". It exposes two string settings, a layout
 * id and a location, and keeps both in the base class's Params map instead of in fields of its
 * own.
 */
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using System.Windows;
using System;
using ProjectWise.Integrations.Common.IRS;
using ProjectWise.Integrations.Common;
using System.Windows.Controls;
using ProjectWise.Integrations.Common.Utils;
using static ODMAManagedArx.odmaClient;
using ODMAManagedArx;


namespace IssuesResolution
{
    class ACADIssueIndicator : IssueIndicatorBase
    {
        /// <summary>
        /// A new indicator gets the "/ACAD" type. The string constructor leaves the type to
        /// whatever the base class parses from the indicator text.
        /// </summary>
        public ACADIssueIndicator() : base()
        {
            this.Type = "/ACAD";
        }

        public ACADIssueIndicator(string indicator) : base(indicator)
        {
        }


        /// <summary>
        /// Recognises an indicator string by its "/ACAD?" prefix, which needs the question mark, so
        /// a bare "/ACAD" does not match. A null argument throws.
        /// </summary>
        public static bool Is(string str)
        {
            return str.StartsWith("/ACAD?");
        }

        public string LayoutId
        {
            get
            {
                string layoutId;
                // With TryGetValue, a missing key yields null instead of an exception.
                this.Params.TryGetValue("LayoutId", out layoutId);
                return layoutId;
            }

            // Indexer assignment adds the key or overwrites it, so setting the value again
            // replaces the earlier one.
            set { this.Params["LayoutId"] = value; }
        }

        public string Location
        {
            get
            {
                string location;
                this.Params.TryGetValue("Location", out location);
                return location;
            }

            set { this.Params["Location"] = value; }
        }
    }
}
