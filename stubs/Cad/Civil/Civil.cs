// Stand-in for the Autodesk.Civil namespace: the enums and the error the plug-ins name there.
using System;

namespace Autodesk.Civil
{
    /// <summary>How a spiral's curvature varies; a clothoid's varies linearly with its length. The alignment stand-in lays every kind as a clothoid.</summary>
    public enum SpiralType
    {
        Clothoid = 256, Bloss, LeastAbsoluteDeflection, Biquadratic, Cubic, CustomBiquadratic, CustomCubic, CustomCubicParabola,
        CustomParabola, CustomSemiquadratic, CustomSine, CustomUserDefined, Parabola, Radioid, Sinusoid, UserDefined
    }

    /// <summary>The same choice as SpiralType, under the name some callers use.</summary>
    public enum SpiralDefinitionType { Clothoid = 256 }

    /// <summary>Which part of a section a cross slope is read for.</summary>
    public enum SuperelevationCrossSegmentType { sectBothSides, LeftInLane, LeftInShoulder, LeftOutLane, LeftOutShoulder, RightInLane, RightInShoulder, RightOutLane, RightOutShoulder }

    /// <summary>Thrown when an entity that was asked for is not there.</summary>
    public class EntityNotFoundException : SystemException
    {
        public EntityNotFoundException(string message) : base(message) { }
    }
}
