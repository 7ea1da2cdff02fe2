namespace Tunnel
{
    /// <summary>
    /// Provides an enumeration of the available Ring types (2D shapes)
    /// </summary>
    public enum RingSystem
    {
        /// <summary>
        /// Explicit values start at 1, so the default value 0 of this enum is not a named ring
        /// type.
        /// </summary>
        Rectangular = 1,
        Trapezoidal = 2,
        Rhomboidal = 3
    }
}
