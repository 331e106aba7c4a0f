/*
 * Declares a property page contract: a WinForms control and tab name, with initialize, save and
 * apply steps.
 */
using System.ComponentModel.Design.Serialization;
using System.ComponentModel.Design;
using System.Windows.Forms;
using pwintegrator.Interop;


namespace DS
{
    public interface ICustomPropertyPage
    {
        System.Windows.Forms.Control PropertyPageControl { get; }
        void InitializeControl();
        void SaveChanges();
        void ApplyChanges();
        string TabName { get; }

    }
}
