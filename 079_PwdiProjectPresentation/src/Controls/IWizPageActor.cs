/*
 * Declares wizard page callbacks for show, back, next and finish, each returning a string.
 */
namespace PwdiProjectPresentation.Controls
{
    public interface IWizPageActor
    {
        string OnShow();
        string OnBack();
        string OnNext();
        string OnFinish();
    }
}
