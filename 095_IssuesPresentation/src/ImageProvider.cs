using System.Windows.Media.Imaging;

namespace IssuesPresentation
{
	// Encapsulates mechanism of getting an image.
	//		This allows easier testing: dropping dependency of such classes as 
	//		'attach issue' on an application GUI.
	public interface ImageProvider
	{
		bool CanProvideImage { get; }
		string ImageName { get; }
		BitmapImage GetImage();
	}
}
