/*
 * Plain 3D point and box value types; NotSet puts double.MinValue in every coordinate, which
 * differs from a default all-zero value.
 */
namespace IssuesProvider.IrsModel
{
    public struct Point3D
    {
        public double X;
        public double Y;
        public double Z;

        public static readonly Point3D NotSet = new Point3D() { X = double.MinValue, Y = double.MinValue, Z = double.MinValue };
    }
    public struct Cube
    {
        public Point3D Min;
        public Point3D Max;

        public static readonly Cube NotSet = new Cube() { Min = Point3D.NotSet, Max = Point3D.NotSet };
    }
}
