// Stand-in for Autodesk.Civil.Settings: a drawing's Civil 3D settings, one object of each kind
// per drawing, holding what is set on it (drawing units in metres until set otherwise).
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.Settings
{
    public enum DrawingUnitType { Feet = 30, Meters = 31 }

    public class SettingsUnitZone
    {
        public DrawingUnitType DrawingUnits { get; set; } = DrawingUnitType.Meters;
    }

    public class SettingsDrawing
    {
        public SettingsUnitZone UnitZoneSettings { get; } = new SettingsUnitZone();
    }

    public class SettingsRoot
    {
        private static readonly ConditionalWeakTable<Database, SettingsRoot> roots = new ConditionalWeakTable<Database, SettingsRoot>();
        private readonly Dictionary<Type, object> settings = new Dictionary<Type, object>();

        internal static SettingsRoot Of(Database database) => roots.GetValue(database, d => new SettingsRoot());

        public SettingsDrawing DrawingSettings { get; } = new SettingsDrawing();

        public T GetSettings<T>() where T : new()
        {
            if (!settings.TryGetValue(typeof(T), out object s))
                settings[typeof(T)] = s = new T();
            return (T)s;
        }
    }
}
