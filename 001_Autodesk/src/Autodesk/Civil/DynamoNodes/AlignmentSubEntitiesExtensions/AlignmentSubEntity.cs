using ACDB = Autodesk.Civil.DatabaseServices;

namespace Autodesk.Civil.DynamoNodes.AlignmentSubEntitiesExtensions
{
    /// <summary>
    /// One sub-entity (line, arc or spiral) of an alignment entity, with where it lies in the
    /// alignment: the entity's order and the sub-entity's index in it.
    /// </summary>
    public class AlignmentSubEntity
    {
        internal ACDB.Alignment Alignment { get; }
        internal ACDB.AlignmentEntity Entity { get; }
        internal ACDB.AlignmentSubEntity Internal { get; }
        public int EntityIndex { get; }
        public int SubEntityIndex { get; }

        internal AlignmentSubEntity(ACDB.Alignment alignment, ACDB.AlignmentEntity entity, int entityIndex, int subEntityIndex, ACDB.AlignmentSubEntity subEntity)
        {
            Alignment = alignment;
            Entity = entity;
            EntityIndex = entityIndex;
            SubEntityIndex = subEntityIndex;
            Internal = subEntity;
        }

        public string SubEntityType => Internal.SubEntityType.ToString();
        public double StartStation => Internal.StartStation;
        public double EndStation => Internal.EndStation;
        public double Length => Internal.Length;

        /// <summary>The sub-entity before this one along the alignment; null for the first.</summary>
        public AlignmentSubEntity Before
        {
            get
            {
                if (SubEntityIndex > 0)
                    return new AlignmentSubEntity(Alignment, Entity, EntityIndex, SubEntityIndex - 1, Entity[SubEntityIndex - 1]);
                if (EntityIndex == 0)
                    return null;
                ACDB.AlignmentEntity previous = Alignment.Entities.GetEntityByOrder(EntityIndex - 1);
                return new AlignmentSubEntity(Alignment, previous, EntityIndex - 1, previous.SubEntityCount - 1, previous[previous.SubEntityCount - 1]);
            }
        }

        public override string ToString() => $"AlignmentSubEntity(Type={SubEntityType}, StartStation={StartStation:0.000}, EndStation={EndStation:0.000})";
    }
}
