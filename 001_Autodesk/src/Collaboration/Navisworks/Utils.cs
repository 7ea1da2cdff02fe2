using System.Numerics;
using Autodesk.DesignScript.Geometry;
using Autodesk.DesignScript.Runtime;

namespace Collaboration.Navisworks
{
    [SupressImportIntoVM]
    public static class Utils
    {
        /// <summary>
        /// The orientation of a camera at the position looking at the target, with +Z up: the
        /// camera's own axes are X to the right, Y up and Z back towards the viewer (it looks
        /// along its -Z). Looking straight up or down, X stays the world X axis.
        /// </summary>
        public static Quaternion ViewpointToQuaternion(Point position, Point target)
        {
            var forward = Vector3.Normalize(new Vector3((float)(target.X - position.X), (float)(target.Y - position.Y), (float)(target.Z - position.Z)));
            var right = Vector3.Cross(forward, Vector3.UnitZ);
            right = right.LengthSquared() < 1e-12f ? Vector3.UnitX : Vector3.Normalize(right);
            var up = Vector3.Cross(right, forward);
            var back = -forward;
            var rotation = new Matrix4x4(right.X, right.Y, right.Z, 0, up.X, up.Y, up.Z, 0, back.X, back.Y, back.Z, 0, 0, 0, 0, 1);
            return Quaternion.CreateFromRotationMatrix(rotation);
        }
    }
}
