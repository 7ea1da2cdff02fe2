// Stand-in for the default styles of Autodesk.Civil.Settings: each kind of object's settings name
// the styles that new objects of that kind take. They hold what is set on them (no style until then).
// The alignment settings hold the radius of the curves put between tangents too.
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.Settings
{
    /// <summary>One setting: its value.</summary>
    public class SettingsValue<T>
    {
        public T Value { get; set; }
    }

    public class SettingsProfileView
    {
        public SettingsProfileViewStyles Styles { get; } = new SettingsProfileViewStyles();
    }

    public class SettingsProfileViewStyles
    {
        public SettingsValue<ObjectId> ProfileViewStyleId { get; } = new SettingsValue<ObjectId>();
        public SettingsValue<ObjectId> ProfileViewBandStyleId { get; } = new SettingsValue<ObjectId>();
        public SettingsValue<ObjectId> ProjectionStyleId { get; } = new SettingsValue<ObjectId>();
    }

    public class SettingsProfile
    {
        public SettingsProfileStyles StyleSettings { get; } = new SettingsProfileStyles();
    }

    public class SettingsProfileStyles
    {
        public SettingsValue<ObjectId> ProfileStyleId { get; } = new SettingsValue<ObjectId>();
        public SettingsValue<ObjectId> ProfileLabelSetId { get; } = new SettingsValue<ObjectId>();
    }

    public class SettingsAlignment
    {
        public SettingsAlignmentStyles StyleSettings { get; } = new SettingsAlignmentStyles();

        /// <summary>The radius of the curve put at each vertex between tangents (drawing units): the drawing's, else 100.</summary>
        internal double DefaultRadius { get; set; } = 100;
    }

    public class SettingsAlignmentStyles
    {
        public SettingsValue<ObjectId> AlignmentStyleId { get; } = new SettingsValue<ObjectId>();
        public SettingsValue<string> AlignmentStyle { get; } = new SettingsValue<string>();
        public SettingsValue<ObjectId> AlignmentLabelSetId { get; } = new SettingsValue<ObjectId>();
        public SettingsValue<string> AlignmentLabelSet { get; } = new SettingsValue<string>();
    }
}
