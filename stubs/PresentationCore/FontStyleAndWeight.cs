// Stand-in for WPF's PresentationCore (added for the project presentation's tests, 079): the font style and
// weight that the project browser's node view models hold, with the members they use.
namespace System.Windows
{
    public struct FontStyle
    {
        readonly int _style;

        internal FontStyle(int style) { _style = style; }

        public static bool operator ==(FontStyle left, FontStyle right) { return left._style == right._style; }
        public static bool operator !=(FontStyle left, FontStyle right) { return left._style != right._style; }
        public override bool Equals(object obj) { return obj is FontStyle && ((FontStyle)obj)._style == _style; }
        public override int GetHashCode() { return _style; }
    }

    public static class FontStyles
    {
        public static FontStyle Normal { get { return new FontStyle(0); } }
        public static FontStyle Oblique { get { return new FontStyle(1); } }
        public static FontStyle Italic { get { return new FontStyle(2); } }
    }

    public struct FontWeight
    {
        /// <summary>
        /// This holds the weight itself, so default(FontWeight) is 0 and is not equal to
        /// FontWeights.Normal, whereas WPF's default value equals Normal.
        /// </summary>
        readonly int _weight;

        internal FontWeight(int weight) { _weight = weight; }

        public static bool operator ==(FontWeight left, FontWeight right) { return left._weight == right._weight; }
        public static bool operator !=(FontWeight left, FontWeight right) { return left._weight != right._weight; }
        public override bool Equals(object obj) { return obj is FontWeight && ((FontWeight)obj)._weight == _weight; }
        public override int GetHashCode() { return _weight; }
    }

    public static class FontWeights
    {
        public static FontWeight Normal { get { return new FontWeight(400); } }
        public static FontWeight SemiBold { get { return new FontWeight(600); } }
        public static FontWeight Bold { get { return new FontWeight(700); } }
    }
}
