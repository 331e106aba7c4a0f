/*
 * Declares a dialog contract that takes save formats and an owner window handle and exposes a
 * gettable and settable selected format.
 */
using System;
using System.Collections.Generic;

namespace DmsApi.Interfaces
{
    public interface IFormatSelectionForm
    {
        IntPtr OwnerHwnd { set; }

        SaveFormat SelectedFormat { get; set; }

        List<SaveFormat> Formats { set; }

        void ShowSelectionDialog();
    }
}
