/*
 * Holds one legend row: its label text, layer, linetype name and linetype scale, which Legend
 * reads when drawing. Instances come from the public ByLayerLinetypeScale factory or from
 * Legend.Auto through the internal constructor. Their values cannot change after construction
 * because every property only has a getter.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.DesignScript.Runtime;
using DynamoServices;

namespace Autodesk.AutoCAD.DynamoNodes
{
    [RegisterForTrace]
    public class LegendItem
    {
        #region PRIVATE FIELDS

        string _layer;
        string _linetype;
        double _linetypeScale;
        string _text;

        public string Layer
        {
            get => _layer;
        }

        public string Linetype
        {
            get => _linetype;
        }

        public double LinetypeScale
        {
            get => _linetypeScale;
        }

        public string Text
        {
            get => _text;
        }
        #endregion

        #region CONSTRUCTOR
        /// <summary>
        /// The text parameter comes before layer. The factory passes named arguments so the two
        /// strings cannot be swapped by position.
        /// </summary>
        internal LegendItem(
             string text,
             string layer,
             string linetype,
             double linetypeScale)
        {
            _layer = layer;
            _linetype = linetype;
            _linetypeScale = linetypeScale;
            _text = text;
        }
        #endregion

        #region PUBLIC CONSTRUCTOR METHODS
        /// <summary>
        /// The linetype may be null. In that case Legend.ToAutoCAD leaves the sample line's
        /// linetype as it was and only applies the scale.
        /// </summary>
        public static LegendItem ByLayerLinetypeScale(string text,
                                                      string layer,
                                                      string linetype,
                                                      double linetypeScale)
        {
            return new LegendItem(
                text: text,
                layer: layer,
                linetype: linetype,
                linetypeScale: linetypeScale);
        }
        #endregion

        public override string ToString()
        {
            return $"LegendItem(Text= {Text})";
        }
    }
}
