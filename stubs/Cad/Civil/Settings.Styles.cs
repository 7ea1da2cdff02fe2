// Stand-in for the default styles of Autodesk.Civil.Settings: each kind of object's settings name
// the styles that new objects of that kind take. They hold what is set on them (no style until then).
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
}
