/*
 * Wraps a Civil subassembly target record so Dynamo can read it and change which objects it
 * targets and which pick rule it uses. The read properties pass through to AcTarget, and Targets
 * turns each stored ObjectId into a Dynamo object through its handle. SetTargets and
 * SetTargetsOption both write inside a DocumentContext on the current document. SetTargetsOption
 * first forces the requested option into the range allowed for the target type, and then writes it
 * only when there are several targets. Both setters log failures instead of throwing, and they
 * return the same instance so calls can be chained.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DynamoNodes;
using Autodesk.Consulting;
using AcAp = Autodesk.AutoCAD.ApplicationServices.Application;
using AcGe = Autodesk.AutoCAD.Geometry;
using CAV = Autodesk.Civil.ApplicationServices;


using DyAutoAdsk = Autodesk.AutoCAD.DynamoNodes;
using DyAutoAps = Autodesk.AutoCAD.DynamoApp.Services;

namespace Autodesk.Civil.DynamoNodes.CorridorExtensions
{
  /// <summary>
  /// Nothing is cached in this wrapper: every getter reads AcTarget on each call, so results follow
  /// whatever the host object holds at that moment.
  /// </summary>
  [DynamoServices.RegisterForTrace]
  /// <summary>
  /// SubassemblyTargetInfo class
  /// </summary>
  public class SubassemblyTargetInfo
  {

    // the host
    internal Autodesk.Civil.DatabaseServices.SubassemblyTargetInfo AcTarget;
    /// <summary>
    /// TargetType property
    /// </summary>
    public string TargetType => AcTarget.TargetType.ToString();
    /// <summary>
    /// DisplayName property
    /// </summary>
    public string DisplayName => AcTarget.DisplayName;
    /// <summary>
    /// TargetToOption property
    /// </summary>
    public string TargetToOption
    {
      get
      {
        // The pick rule only matters when several objects are targeted, so with zero or one target
        // this returns null instead of the stored option.
        if (AcTarget.TargetIds.Count > 1)
          return AcTarget.TargetToOption.ToString();
        else return null;
      }
    }
    /// <summary>
    /// SubassemblyName property
    /// </summary>
    public string SubassemblyName => AcTarget.SubassemblyName;
    /// <summary>
    /// LogicalName property
    /// </summary>
    public string LogicalName => AcTarget.LogicalName;
    /// <summary>
    /// AssemblyGroupName property
    /// </summary>
    public string AssemblyGroupName => AcTarget.AssemblyGroupName;
    /// <summary>
    /// Targets property
    /// </summary>
    public List<DyAutoAdsk.Object> Targets
    {
      get
      {
        List<DyAutoAdsk.Object> targets = new List<DyAutoAdsk.Object>();

        // Each id is resolved by its handle string, and the list keeps the order of TargetIds, so
        // three ids yield a three-item list.
        foreach (ObjectId o in AcTarget.TargetIds)
        {
          targets.Add(DyAutoAdsk.SelectionByQuery.GetObjectByObjectHandle(o.Handle.ToString()));
        }
        return targets;
      }
    }

    // constructor
    internal SubassemblyTargetInfo(Autodesk.Civil.DatabaseServices.SubassemblyTargetInfo target)
    {
      AcTarget = target;
    }

    /// <summary>
    /// set the target objects
    /// </summary>
    public SubassemblyTargetInfo
      SetTargets(List<DyAutoAdsk.Object> targets)
    {
      // The write happens inside a DocumentContext on the current document, the same scope that
      // SetTargetsOption and TkSubassemblyParameter.SetValue use for their writes.
      using (DyAutoAps.DocumentContext dc = new DyAutoAps.DocumentContext(DyAutoAdsk.Document.Current.AcDocument))
      {
        ObjectIdCollection ids = new ObjectIdCollection();
        foreach (DyAutoAdsk.Object o in targets)
        {
          // The collection holds only the objects passed in, in their given order, and is assigned
          // as a whole rather than merged with the existing targets.
          ids.Add(o.InternalObjectId);
        }
        try
        {
          AcTarget.TargetIds = ids;
        }
        catch (System.Exception ex)
        {
          // A rejected assignment is only logged; the method still returns this, so callers get no
          // error signal.
          Log.Instance.Exception(ex);
        }
      }
      return this;
    }
    /// <summary>
    /// set the target options
    /// </summary>
    /// <param name="option"></param>
    /// <returns></returns>
    public SubassemblyTargetInfo
      SetTargetsOption(int option = 0)
    {
      // Option codes map 0 Nearest, 1 Lowest, 2 Flattest and 3 Largest, as in the branches below.
      // Offset, Alignment and OffsetPipe targets allow only 0 or 1; for example, option 3 on an
      // Offset target becomes 0, so Nearest is applied.
      if (AcTarget.TargetType == SubassemblyLogicalNameType.Offset)
      {
        if (option >  1)
        {
          option = 0;
          Log.Instance.Error("The option has been overridden to Nearest because the target is of type Offset");
        }
      }
      if (AcTarget.TargetType == SubassemblyLogicalNameType.Alignment)
      {
        if (option > 1)
        {
          option = 0;
          Log.Instance.Error("The option has been overridden to Nearest because the target is of type Alignment");
        }
      }
      if (AcTarget.TargetType == SubassemblyLogicalNameType.OffsetPipe)
      {
        if (option > 1)
        {
          option = 0;
          Log.Instance.Error("The option has been overridden to Nearest because the target is of type OffsetPipe");
        }
      }
      // Elevation, ElevationPipe and Profile targets are raised to at least 2: option 0 or 1
      // becomes 2 (Flattest), while 3 passes through as Largest.
      if (AcTarget.TargetType == SubassemblyLogicalNameType.Elevation)
      {
        if (option < 2)
        {
          option = 2;
          Log.Instance.Error("The option has been overridden to Flattest because the target is of type Elevation");
        }
      }
      if (AcTarget.TargetType == SubassemblyLogicalNameType.ElevationPipe)
      {
        if (option < 2)
        {
          option = 2;
          Log.Instance.Error("The option has been overridden to Flattest because the target is of type ElevationPipe");
        }
      }
      if (AcTarget.TargetType == SubassemblyLogicalNameType.Profile)
      {
        if (option < 2)
        {
          option = 2;
          Log.Instance.Error("The option has been overridden to Flattest because the target is of type Profile");
        }
      }
      // Surface targets return before any write, whatever option was given.
      if (AcTarget.TargetType == SubassemblyLogicalNameType.Surface)
      {
        Log.Instance.Error("The target is of type Surface");
        return this;
      }
      using (DyAutoAps.DocumentContext dc = new DyAutoAps.DocumentContext(DyAutoAdsk.Document.Current.AcDocument))
      {
        // With zero or one target the option is not written, which matches the getter reporting
        // null in that case.
        if (AcTarget.TargetIds.Count > 1)
        {
          try
          {
            // Values outside 0 to 3 match no branch and leave TargetToOption as it was; for
            // example, -1 on an Offset target passes the greater-than-1 check unchanged.
            if (option == 0)
            {
              AcTarget.TargetToOption = SubassemblyTargetToOption.Nearest;
            }
            else if (option == 1)
            {
              AcTarget.TargetToOption = SubassemblyTargetToOption.Lowest;
            }
            else if (option == 2)
            {
              AcTarget.TargetToOption = SubassemblyTargetToOption.Flattest;
            }
            else if (option == 3)
            {
              AcTarget.TargetToOption = SubassemblyTargetToOption.Largest;
            }
          }
          catch (System.Exception e)
          {
            Log.Instance.Exception(e);
          }
        }
      }
      // Logs the option in effect after the call, whether or not it was written.
      Log.Instance.Info($"TargetsToOption{AcTarget.TargetToOption}");
      return this;
    }

    #region overrides

    public override string ToString()
    {
      return $"SubassemblyTargetInfo(Logical={this.LogicalName}, Display={this.DisplayName}, Subassembly={this.SubassemblyName})";
    }
    #endregion overrides
  }
}
