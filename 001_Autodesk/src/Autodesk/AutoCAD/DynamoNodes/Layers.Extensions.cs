/*
 * Dynamo nodes that read and change one property at a time on layers of the current AutoCAD
 * drawing. Each method opens a DocumentContext on the current document's database and reads the
 * layer table through its transaction. If the table holds the layer's name, the method upgrades
 * the table, opens that layer's record for write, reads or sets one property, then downgrades the
 * table. A null layer, or a name the table lacks, gives a default result: null, false, 0 or an
 * empty string for getters, and the unchanged or null layer for setters. Setters return their
 * input layer so calls can be chained.
 */
using System;
using Autodesk.Consulting;
using DSCore;

using ABL = Autodesk.AutoCAD.DatabaseServices.LayerTableRecord;

namespace Autodesk.AutoCAD.DynamoNodes
{
  /// <summary>
  /// The class itself is hidden from the Dynamo library. Each public node opts back in with its own
  /// visibility attribute, except Internal, which stays hidden.
  /// </summary>
  [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(false)]
  public static class LayerExtensions
  {
    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(true)]
    public static Layer ByNameColor(string name, Color color = null)
    {
      Layer layer = null;

      // The context wraps the active document's database, so every lookup below goes through that
      // context's transaction.
      using (var docContext = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(Document.Current.AcDocument.Database))
      {
        // The named layer is made when the drawing has none of that name.
        AutoCADUtility.EnsureLayer(docContext, Utilities.GetLayer(name));

        // The colour is applied to the layer of this name, new or existing.
        if (docContext.Transaction.GetObject(docContext.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) is Autodesk.AutoCAD.DatabaseServices.LayerTable layerTable && layerTable != null && layerTable.Has(name))
        {
          // The table is upgraded around the record access and downgraded afterwards. Every method
          // in this class repeats this pairing.
          layerTable.UpgradeOpen();
          if (docContext.Transaction.GetObject(layerTable[name], Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) is Autodesk.AutoCAD.DatabaseServices.LayerTableRecord record)
          {
            // A null colour leaves the layer's existing colour alone, so calling with only a name
            // just makes sure the layer exists.
            if (color != null)
            {
              // Only the red, green and blue components are carried over, and the record receives
              // a true colour built from them.
              record.Color = Autodesk.AutoCAD.Colors.Color.FromRgb(color.Red, color.Green, color.Blue);
            }
          }
          layerTable.DowngradeOpen();
        }
      }

      // The result comes from a fresh lookup by name after the context has been disposed. The
      // local declared at the top stays null and is not returned.
      return Document.Current.LayerByName(name);
    }



    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(true)]
    public static string GetPlotStyle(Layer layer)
    {
      // A null layer yields null. A layer missing from the table yields the empty string set
      // below, so callers can tell the two cases apart.
      if (layer == null) return null;

      string plotStyle = "";
      using (var docContext = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(Document.Current.AcDocument.Database))
      {
        // The table lookup is by name only. A Layer object whose name no longer exists in the
        // drawing falls through to the empty result.
        if (docContext.Transaction.GetObject(docContext.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) is Autodesk.AutoCAD.DatabaseServices.LayerTable layerTable && layerTable != null && layerTable.Has(layer.Name))
        {
          layerTable.UpgradeOpen();
          if (docContext.Transaction.GetObject(layerTable[layer.Name], Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) is Autodesk.AutoCAD.DatabaseServices.LayerTableRecord record)
          {
            // Whatever plot style name the record holds is returned as is.
            plotStyle = record.PlotStyleName;
          }
          layerTable.DowngradeOpen();
        }
      }

      return plotStyle;
    }

    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(true)]
    public static Layer SetPlotStyle(Layer layer, string plotStyle)
    {
      // A null, empty or whitespace-only style name, or a null layer, returns the input layer
      // without touching the database.
      if (string.IsNullOrEmpty(plotStyle) || string.IsNullOrWhiteSpace(plotStyle) || layer == null) return layer;

      // Layers only take plot style names in a drawing that uses named plot styles. A
      // colour-dependent drawing is therefore rejected with an exception before any database work.
      if (PlotStyle.IsPlotColorDependent())
      {
        throw new Exception("The Document plot style mode is color dependent");
      }

      using (var docContext = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(Document.Current.AcDocument.Database))
      {
        if (docContext.Transaction.GetObject(docContext.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) is Autodesk.AutoCAD.DatabaseServices.LayerTable layerTable && layerTable != null && layerTable.Has(layer.Name))
        {
          layerTable.UpgradeOpen();
          if (docContext.Transaction.GetObject(layerTable[layer.Name], Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) is Autodesk.AutoCAD.DatabaseServices.LayerTableRecord record)
          {
            // The name is assigned directly; the code does not check that a plot style of that
            // name exists.
            record.PlotStyleName = plotStyle;
          }
          layerTable.DowngradeOpen();
        }
      }

      return layer;
    }




    /// <summary>
    /// This is a hidden extension that hands back the raw layer table record for a Layer, or null
    /// when the table lacks its name. The record was obtained through the context opened here.
    /// </summary>
    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(false)]
    public static ABL Internal(this Layer layer)
    {
      ABL layerTableRecord = null;
      using (var docContext = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(Document.Current.AcDocument.Database))
      {
        if (docContext.Transaction.GetObject(docContext.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) is Autodesk.AutoCAD.DatabaseServices.LayerTable layerTable && layerTable != null && layerTable.Has(layer.Name))
        {
          layerTable.UpgradeOpen();
          // The cast uses 'as', so a record of another type also produces null rather than an
          // exception.
          layerTableRecord = docContext.Transaction.GetObject(layerTable[layer.Name], Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) as Autodesk.AutoCAD.DatabaseServices.LayerTableRecord;
          layerTable.DowngradeOpen();
        }
      }

      return layerTableRecord;
    }

    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(true)]
    public static Layer SetIsOn(Layer layer, bool on = true)
    {
      // A null layer returns null here, whereas the getters return a default value for it.
      if (layer == null) return null;

      using (var docContext = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(Document.Current.AcDocument.Database))
      {
        Autodesk.AutoCAD.DatabaseServices.LayerTable layerTable = docContext.Transaction.GetObject(docContext.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.LayerTable;
        if (layerTable != null && layerTable.Has(layer.Name))
        {
          layerTable.UpgradeOpen();
          Autodesk.AutoCAD.DatabaseServices.LayerTableRecord layerTableRecord = docContext.Transaction.GetObject(layerTable[layer.Name], Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) as Autodesk.AutoCAD.DatabaseServices.LayerTableRecord;

          // The record stores "off" rather than "on", so the flag is inverted. The default on =
          // true therefore turns the layer on.
          layerTableRecord.IsOff = !on;

          layerTable.DowngradeOpen();
        }
      }
      return layer;
    }

    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(true)]
    public static Layer SetIsFrozen(Layer layer, bool frozen = false)
    {
      // The default frozen = false means a call without the flag thaws the layer.
      if (layer == null) return null;

      using (var docContext = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(Document.Current.AcDocument.Database))
      {
        Autodesk.AutoCAD.DatabaseServices.LayerTable layerTable = docContext.Transaction.GetObject(docContext.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.LayerTable;
        if (layerTable != null && layerTable.Has(layer.Name))
        {
          layerTable.UpgradeOpen();
          Autodesk.AutoCAD.DatabaseServices.LayerTableRecord layerTableRecord = docContext.Transaction.GetObject(layerTable[layer.Name], Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) as Autodesk.AutoCAD.DatabaseServices.LayerTableRecord;
          // The current layer is compared by name. For the current layer, thawing is refused as
          // well as freezing: only a warning is logged and the layer is returned unchanged.
          if (Document.Current.CurrentLayer != layerTableRecord.Name)
          {
            layerTableRecord.IsFrozen = frozen;
          }
          else
          {
            Log.Instance.Warning(string.Format("Cannot Freeze current layer {0}", Document.Current.CurrentLayer));
          }
          layerTable.DowngradeOpen();
        }
      }
      return layer;
    }






    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(true)]
    public static bool IsHidden(Layer layer)
    {
      if (layer == null) return false;

      // Stays false when the layer is not found, which reads the same as a visible layer.
      bool hidden = false;
      using (var docContext = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(Document.Current.AcDocument.Database))
      {
        if (docContext.Transaction.GetObject(docContext.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) is Autodesk.AutoCAD.DatabaseServices.LayerTable layerTable
            && layerTable != null && layerTable.Has(layer.Name))
        {
          layerTable.UpgradeOpen();
          if (docContext.Transaction.GetObject(layerTable[layer.Name], Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) is Autodesk.AutoCAD.DatabaseServices.LayerTableRecord record)
          {
            hidden = record.IsHidden;
          }
          layerTable.DowngradeOpen();
        }
      }
      return hidden;
    }

    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(true)]
    public static Layer SetIsHidden(Layer layer, bool hide = false)
    {
      if (layer == null) return null;

      using (var docContext = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(Document.Current.AcDocument.Database))
      {
        Autodesk.AutoCAD.DatabaseServices.LayerTable layerTable = docContext.Transaction.GetObject(docContext.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.LayerTable;
        if (layerTable != null && layerTable.Has(layer.Name))
        {
          layerTable.UpgradeOpen();
          Autodesk.AutoCAD.DatabaseServices.LayerTableRecord layerTableRecord = docContext.Transaction.GetObject(layerTable[layer.Name], Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) as Autodesk.AutoCAD.DatabaseServices.LayerTableRecord;
          // Layers "0" and "Defpoints" are skipped without any warning, unlike the freeze and lock
          // setters, which log one.
          if ("0" != layerTableRecord.Name && "Defpoints" != layerTableRecord.Name)
          {
            layerTableRecord.IsHidden = hide;
          }
          layerTable.DowngradeOpen();
        }
      }
      return layer;
    }




    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(true)]
    public static bool IsLocked(Layer layer)
    {
      if (layer == null) return false;

      // Stays false when the layer is not found, so a missing layer looks unlocked.
      bool locked = false;
      using (var docContext = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(Document.Current.AcDocument.Database))
      {
        if (docContext.Transaction.GetObject(docContext.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) is Autodesk.AutoCAD.DatabaseServices.LayerTable layerTable && layerTable != null && layerTable.Has(layer.Name))
        {
          layerTable.UpgradeOpen();
          if (docContext.Transaction.GetObject(layerTable[layer.Name], Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) is Autodesk.AutoCAD.DatabaseServices.LayerTableRecord record)
          {
            locked = record.IsLocked;
          }
          layerTable.DowngradeOpen();
        }
      }
      return locked;
    }

    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(true)]
    public static Layer SetIsLocked(Layer layer, bool lockLayer = false)
    {
      if (layer == null) return null;

      using (var docContext = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(Document.Current.AcDocument.Database))
      {
        Autodesk.AutoCAD.DatabaseServices.LayerTable layerTable = docContext.Transaction.GetObject(docContext.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.LayerTable;
        if (layerTable != null && layerTable.Has(layer.Name))
        {
          layerTable.UpgradeOpen();
          Autodesk.AutoCAD.DatabaseServices.LayerTableRecord layerTableRecord = docContext.Transaction.GetObject(layerTable[layer.Name], Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) as Autodesk.AutoCAD.DatabaseServices.LayerTableRecord;
          // As with freezing, the current layer is left untouched in both directions: neither
          // locking nor unlocking is applied, and a warning is logged.
          if (Document.Current.CurrentLayer != layerTableRecord.Name)
          {
            layerTableRecord.IsLocked = lockLayer;
          }
          else
          {
            Log.Instance.Warning(string.Format("Cannot Lock current layer {0}", Document.Current.CurrentLayer));
          }
          layerTable.DowngradeOpen();
        }
      }
      return layer;
    }




    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(true)]
    public static bool IsPlottable(Layer layer)
    {
      if (layer == null) return false;

      // Stays false when the layer is not found, so a missing layer looks non-plottable.
      bool plottable = false;
      using (var docContext = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(Document.Current.AcDocument.Database))
      {
        if (docContext.Transaction.GetObject(docContext.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) is Autodesk.AutoCAD.DatabaseServices.LayerTable layerTable && layerTable != null && layerTable.Has(layer.Name))
        {
          layerTable.UpgradeOpen();
          if (docContext.Transaction.GetObject(layerTable[layer.Name], Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) is Autodesk.AutoCAD.DatabaseServices.LayerTableRecord record)
          {
            plottable = record.IsPlottable;
          }
          layerTable.DowngradeOpen();
        }
      }
      return plottable;
    }

    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(true)]
    public static Layer SetIsPlottable(Layer layer, bool plottable = true)
    {
      if (layer == null) return null;

      using (var docContext = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(Document.Current.AcDocument.Database))
      {
        Autodesk.AutoCAD.DatabaseServices.LayerTable layerTable = docContext.Transaction.GetObject(docContext.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.LayerTable;
        if (layerTable != null && layerTable.Has(layer.Name))
        {
          layerTable.UpgradeOpen();
          Autodesk.AutoCAD.DatabaseServices.LayerTableRecord layerTableRecord = docContext.Transaction.GetObject(layerTable[layer.Name], Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) as Autodesk.AutoCAD.DatabaseServices.LayerTableRecord;
          // Defpoints is excluded whatever value is passed, so the warning is also logged when
          // plottable is false.
          if ("Defpoints" != layerTableRecord.Name)
          {
            layerTableRecord.IsPlottable = plottable;
          }
          else
          {
            Log.Instance.Warning("Cannot set Defpoints to Plottable");
          }
          layerTable.DowngradeOpen();
        }
      }
      return layer;
    }




    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(true)]
    public static bool IsReconciled(Layer layer)
    {
      if (layer == null) return false;

      // Stays false when the layer is not found.
      bool reconciled = false;
      using (var docContext = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(Document.Current.AcDocument.Database))
      {
        if (docContext.Transaction.GetObject(docContext.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) is Autodesk.AutoCAD.DatabaseServices.LayerTable layerTable && layerTable != null && layerTable.Has(layer.Name))
        {
          layerTable.UpgradeOpen();
          if (docContext.Transaction.GetObject(layerTable[layer.Name], Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) is Autodesk.AutoCAD.DatabaseServices.LayerTableRecord record)
          {
            reconciled = record.IsReconciled;
          }
          layerTable.DowngradeOpen();
        }
      }
      return reconciled;
    }

    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(true)]
    public static Layer SetIsReconciled(Layer layer, bool reconciled = false)
    {
      if (layer == null) return null;

      using (var docContext = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(Document.Current.AcDocument.Database))
      {
        Autodesk.AutoCAD.DatabaseServices.LayerTable layerTable = docContext.Transaction.GetObject(docContext.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.LayerTable;
        if (layerTable != null && layerTable.Has(layer.Name))
        {
          layerTable.UpgradeOpen();
          Autodesk.AutoCAD.DatabaseServices.LayerTableRecord layerTableRecord = docContext.Transaction.GetObject(layerTable[layer.Name], Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) as Autodesk.AutoCAD.DatabaseServices.LayerTableRecord;
          // There is no name or current-layer check here, so any layer found in the table is
          // updated, including "0" and "Defpoints".
          layerTableRecord.IsReconciled = reconciled;
          layerTable.DowngradeOpen();
        }
      }
      return layer;
    }




    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(true)]
    public static bool IsUsed(Layer layer)
    {
      if (layer == null) return false;

      // Reports the record's IsUsed flag as stored, and false for a missing layer.
      bool used = false;
      using (var docContext = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(Document.Current.AcDocument.Database))
      {
        if (docContext.Transaction.GetObject(docContext.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) is Autodesk.AutoCAD.DatabaseServices.LayerTable layerTable && layerTable != null && layerTable.Has(layer.Name))
        {
          layerTable.UpgradeOpen();
          if (docContext.Transaction.GetObject(layerTable[layer.Name], Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) is Autodesk.AutoCAD.DatabaseServices.LayerTableRecord record)
          {
            used = record.IsUsed;
          }
          layerTable.DowngradeOpen();
        }
      }
      return used;
    }


    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(true)]
    public static double GetTransparency(Layer layer)
    {
      // Returns 0 for a null layer, which is the same value as a fully opaque layer.
      if (layer == null) return 0;

      double transparency = 0;
      using (var docContext = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(Document.Current.AcDocument.Database))
      {
        Autodesk.AutoCAD.DatabaseServices.LayerTable layerTable = docContext.Transaction.GetObject(docContext.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.LayerTable;
        if (layerTable != null && layerTable.Has(layer.Name))
        {
          layerTable.UpgradeOpen();
          Autodesk.AutoCAD.DatabaseServices.LayerTableRecord layerTableRecord = docContext.Transaction.GetObject(layerTable[layer.Name], Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) as Autodesk.AutoCAD.DatabaseServices.LayerTableRecord;
          // Only alpha-based transparency is converted. A layer whose transparency is not by alpha
          // reports 0, as if opaque.
          if (layerTableRecord.Transparency.IsByAlpha)
          {
            // Alpha 255 means opaque, so it is inverted and scaled to a percentage with integer
            // division, truncating toward zero. Examples: alpha 127 gives 128*100/255 = 50, alpha
            // 0 gives 100, and alpha 255 gives 0.
            transparency = (255 - layerTableRecord.Transparency.Alpha) * 100 / 255;
          }
          layerTable.DowngradeOpen();
        }
      }
      return transparency;
    }

    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(true)]
    public static Layer SetTransparency(Layer layer, double transparency = 0)
    {
      if (layer == null) return null;

      // Out-of-range inputs are clamped into 0 to 100, so -5 becomes 0 and 150 becomes 100.
      if (transparency < 0) transparency = 0;
      if (transparency > 100) transparency = 100;
      using (var docContext = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(Document.Current.AcDocument.Database))
      {
        Autodesk.AutoCAD.DatabaseServices.LayerTable layerTable = docContext.Transaction.GetObject(docContext.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.LayerTable;
        if (layerTable != null && layerTable.Has(layer.Name))
        {
          layerTable.UpgradeOpen();
          Autodesk.AutoCAD.DatabaseServices.LayerTableRecord layerTableRecord = docContext.Transaction.GetObject(layerTable[layer.Name], Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) as Autodesk.AutoCAD.DatabaseServices.LayerTableRecord;
          // This is the inverse of GetTransparency's percentage: the percentage is mapped to an
          // alpha where 255 is opaque, and the cast to byte truncates. For example, 50 gives
          // 127.5, stored as 127, which reads back as 50; 30 gives 178, which reads back as 30;
          // 100 gives 0.
          byte value = (byte)(255.0 * (100 - transparency) / 100.0);
          // The new transparency is built from the alpha byte, so GetTransparency sees it as
          // by-alpha and converts it back.
          layerTableRecord.Transparency = new Autodesk.AutoCAD.Colors.Transparency(value);
          layerTable.DowngradeOpen();
        }
      }
      // The input layer is returned even when its name was not found and nothing was changed.
      return layer;
    }
  }
}
