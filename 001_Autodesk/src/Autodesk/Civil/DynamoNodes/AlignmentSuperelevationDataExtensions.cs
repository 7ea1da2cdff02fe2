/*
 * Wrapper types that give Dynamo Civil superelevation critical stations and curves as plain
 * numbers and strings, plus the name parsers AddSuperelevationData uses. Each property reads the
 * wrapped Civil object when it is asked for, so its values follow later edits to that object. Each
 * nested enum member takes its value from the Civil enum member of the same name, so a parsed name
 * can be cast straight across.
 */
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoNodes;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.DesignScript.Runtime;

namespace Autodesk.Civil.DynamoNodes
{
    public class AlignmentSuperelevationDataExtensions
    {
        public class AlignmentSuperelevationData
        {

            public enum AlignmentSuperelevationType
            {
                None = SuperelevationCriticalStationType.None,
                NormalCrownFull = SuperelevationCriticalStationType.NormalCrownFull,
                BeginNormalCrown = SuperelevationCriticalStationType.BeginNormalCrown,
                EndNormalCrown = SuperelevationCriticalStationType.EndNormalCrown,
                BeginLevelCrown = SuperelevationCriticalStationType.BeginLevelCrown,
                EndLevelCrown = SuperelevationCriticalStationType.EndLevelCrown,
                BeginSuper = SuperelevationCriticalStationType.BeginSuper,
                EndSuper = SuperelevationCriticalStationType.EndSuper,
                FullSuper = SuperelevationCriticalStationType.FullSuper,
                BeginReverseCurve = SuperelevationCriticalStationType.BeginReverseCurve,
                EndReverseCurve = SuperelevationCriticalStationType.EndReverseCurve
            }

            public enum SuperelevationAttainmentRegion
            {
                None = SuperelevationAttainmentRegionType.None,
                InAlignment = SuperelevationAttainmentRegionType.InAlignment,
                OutOfAlignment = SuperelevationAttainmentRegionType.OutOfAlignment,
                Shared = SuperelevationAttainmentRegionType.Shared

            }

            public SuperelevationCriticalStation InternalCriticalStation { get; set; }

            public AlignmentSuperelevationData(SuperelevationCriticalStation internalCriticalStation)
            {
                this.InternalCriticalStation = internalCriticalStation;
            }

            public double Station => InternalCriticalStation.Station;

            public string CriticalStationType => InternalCriticalStation.Type.ToString();

            public string AttainmentRegionType => InternalCriticalStation.Region.ToString();

            /// <summary>
            /// The roll is given both as its underlying integer and as its enum name.
            /// </summary>
            public int SuperelevationRollType => (int)InternalCriticalStation.SuperelevationRoll;

            public string SuperelevationRollString => InternalCriticalStation.SuperelevationRoll.ToString();

            /// <summary>
            /// Accepts only an exact, case-sensitive member name of AlignmentSuperelevationType.
            /// "FullSuper" parses, but "fullsuper" or a numeric string throws, with the list of
            /// valid names; Enum.Parse alone would accept the numeric string.
            /// </summary>
            internal static SuperelevationCriticalStationType ParseCriticalStationType(string alignmentType)
            {
                var names = AlignmentSuperelevationType.GetNames(typeof(AlignmentSuperelevationType));
                if (!names.Contains(alignmentType))
                    throw new System.Exception("AlignmentSuperelevationType must be one of the following strings: " + string.Join(",", names));
                // The parsed value is cast to the Civil type; the values match because each member
                // here is defined from the Civil member.
                return (SuperelevationCriticalStationType)(AlignmentSuperelevationType)AlignmentSuperelevationType.Parse(typeof(AlignmentSuperelevationType), alignmentType);

            }

            /// <summary>
            /// Regions follow the same exact-name rule: None, InAlignment, OutOfAlignment or
            /// Shared.
            /// </summary>
            internal static SuperelevationAttainmentRegionType ParseAttainmentRegionType(string regionType)
            {
                var names = SuperelevationAttainmentRegion.GetNames(typeof(SuperelevationAttainmentRegion));
                if (!names.Contains(regionType))
                    throw new System.Exception("SuperelevationAttainmentRegion must be one of the following strings: " + string.Join(",", names));
                return (SuperelevationAttainmentRegionType)(SuperelevationAttainmentRegion)SuperelevationAttainmentRegion.Parse(typeof(SuperelevationAttainmentRegion), regionType);

            }
        }

        public class AlignmentSuperelevationCurve
        {
            public SuperelevationCurve InternalSuperelevationCurve { get; set; }

            public AlignmentSuperelevationCurve(SuperelevationCurve internalSuperelevationCurve)
            {
                this.InternalSuperelevationCurve = internalSuperelevationCurve;
            }

            /// <summary>
            /// Returns the wrapped curve's PvStation, read again on each access.
            /// </summary>
            public double PVIStation => this.InternalSuperelevationCurve.PvStation;
        }

    }
}
