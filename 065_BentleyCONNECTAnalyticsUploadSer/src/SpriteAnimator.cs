/*
 * Shows one frame of a horizontal sprite strip in a child Image whose Source is a CroppedBitmap,
 * picking the frame from Progress. Each Progress change recomputes the crop's left edge and
 * replaces the Image source with a new CroppedBitmap over the same full strip.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;

namespace Bentley.CONNECT.Analytics.UploadServiceConfigCommon
{
    /// <summary>
    /// Simple class to animate a sprite.
    /// </summary>
    public sealed class SpriteAnimator : Decorator
    {
        public static readonly DependencyProperty ProgressProperty =
            DependencyProperty.Register("Progress", typeof(Double), typeof(SpriteAnimator),
                new FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnPropChanged));

        public static readonly DependencyProperty FrameCountProperty = DependencyProperty.Register("FrameCount", typeof(int), typeof(SpriteAnimator));

        public int FrameCount
        {
            get { return (int)GetValue(FrameCountProperty); }
            set { SetValue(FrameCountProperty, value); }
        }

        public double Progress
        {
            get { return (double) GetValue(ProgressProperty); }
            set { SetValue(ProgressProperty, value); }
        }

        /// <summary>
        /// Left edge in pixels of the frame last shown; it starts at 0, the first frame.
        /// </summary>
        private int Pos { get; set; }

        private void ScrollImage(double pos)
        {
            if (FrameCount < 2) return;
            var cropper = Child as Image;
            if (cropper == null) return;
            var croppedBitmap = cropper.Source as CroppedBitmap;
            if (croppedBitmap == null) return;
            int newpos;
            // Progress is treated as a fraction. With 8 frames of width 32 and pos 0.5, the frame
            // is 4 and the edge is 128. A pos of 1.0 gives frame 8, which is clamped to 7 for an
            // edge of 224, and a negative pos clamps to frame 0.
            newpos = croppedBitmap.SourceRect.Width*Math.Max(0, Math.Min((int)(FrameCount*pos), FrameCount - 1));
            if (Pos == newpos) return;
            Pos = newpos;
            cropper.Source = new CroppedBitmap(croppedBitmap.Source, new Int32Rect(Pos, 0, croppedBitmap.SourceRect.Width, croppedBitmap.SourceRect.Height));
        }

        private static void OnPropChanged(DependencyObject d, DependencyPropertyChangedEventArgs eventArgs)
        {
            var self = (SpriteAnimator) d;
            var newpos = eventArgs.NewValue as double?;
            if (newpos.HasValue)
            {
                self.ScrollImage(newpos.Value);
            }
        }
    }
}
