/*
 * Wraps one subassembly parameter (an IParam) together with the Subassembly that owns it, for use
 * from Dynamo. The read properties pass straight through to AcParameter on every call.
 * ParameterType and SetValue branch on the concrete parameter class: bool, double, long or string.
 * SetValue writes through the owning subassembly: it opens the current document's context,
 * upgrades the subassembly for write, converts and stores the value, and then downgrades the
 * subassembly again, logging failures instead of throwing them.
 */
using System;
using Autodesk.Civil.Runtime;
using Autodesk.Consulting;
using System.Reflection;
using Autodesk.Civil.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;

using DyAutoAdsk = Autodesk.AutoCAD.DynamoNodes;
using DyAutoAps = Autodesk.AutoCAD.DynamoApp.Services;

namespace Autodesk.Civil.DynamoNodes.CorridorExtensions
{
  using ADB = Autodesk.AutoCAD.DatabaseServices;
  using AcAp = Autodesk.AutoCAD.ApplicationServices.Application;
  using CAP = Autodesk.Civil.ApplicationServices;


  [DynamoServices.RegisterForTrace]
  /// <summary>
  /// TkSubassemblyParameter class
  /// </summary>
  public class TkSubassemblyParameter
  {

    // the host
    internal IParam AcParameter;
    // the subassembly
    internal Subassembly subassembly;
    // the type
    internal string type;
    // the name
    internal string name;
    // the comment
    internal string comment;
    // the description
    internal string description;
    // the order
    internal ushort order;
    // the access
    internal string access;
    // the isreadonly
    internal bool isreadonly;
    // the value
    internal object value;
    // the key
    internal string key;



    #region public properties
    /// <summary>
    /// ParameterType property
    /// </summary>
    public string ParameterType
    {
      // Type tests run in the order bool, double, long, string; the first three take their text
      // from the TypeInfo enum, string parameters report the literal "String", and any other
      // IParam class gives null.
      get {
        string typeString = null;
        if (AcParameter is ParamBool)
        {
          ParamBool paramBool = (ParamBool)AcParameter;
          typeString = paramBool.TypeInfo.ToString();
        }
        else if (AcParameter is ParamDouble)
        {
          ParamDouble ParamDouble = (ParamDouble)AcParameter;
          typeString = ParamDouble.TypeInfo.ToString();
        }
        else if (AcParameter is ParamLong)
        {
          ParamLong paramLong = (ParamLong)AcParameter;
          typeString = paramLong.TypeInfo.ToString();
        }
        else if (AcParameter is ParamString)
        {
          ParamString paramString = (ParamString)AcParameter;
          typeString = "String";
        }
        return typeString;
      }
    }
    /// <summary>
    /// Name property
    /// </summary>
    public string Name
    {
      get{ return AcParameter.DisplayName; }
    }
    /// <summary>
    /// Comment property
    /// </summary>
    public string Comment
    {
      get{ return AcParameter.Comment; }
    }
    /// <summary>
    /// Description property
    /// </summary>
    public string Description
    {
      get{ return AcParameter.Description; }
    }
    /// <summary>
    /// Order property
    /// </summary>
    public ushort Order
    {
      get{ return AcParameter.DisplayOrder; }
    }
    /// <summary>
    /// Access property
    /// </summary>
    public string Access
    {
      get { return AcParameter.Access.ToString(); }
    }
    /// <summary>
    /// IsReadOnly property
    /// </summary>
    public bool IsReadOnly
    {
      get { return AcParameter.IsReadOnly; }
    }
    /// <summary>
    /// Value property
    /// </summary>
    public object Value
    {
      get { return AcParameter.Value; }
    }
    /// <summary>
    /// Subassembly property
    /// </summary>
    public Subassembly Subassembly => subassembly;

    #endregion public properties

    // constructor
    internal TkSubassemblyParameter(IParam parameter, Subassembly subassembly)
    {
      // A null parameter is only logged, and both AcParameter and subassembly keep their default
      // null.
      if(parameter is null)
        Log.Instance.Error($"The parameter received a null object");
      else
      {
        this.AcParameter = parameter;
        this.subassembly = subassembly;
      }
    }

    /// <summary>
    /// Setvalue 
    /// </summary>
    /// <param name="value"></param>
    /// <returns></returns>
    public TkSubassemblyParameter SetValue(
      object value,
      bool rebuild = false)
    {
      using (DyAutoAps.DocumentContext dc = new DyAutoAps.DocumentContext(DyAutoAdsk.Document.Current.AcDocument))
      {
        // The owning subassembly is switched to write mode before any value is set and back at the
        // end; because the catch below swallows exceptions, the downgrade still runs after a
        // failed conversion.
        this.Subassembly.AcSubassembly.UpgradeOpen();
        try
        {
          if (AcParameter is ParamBool)
          {
            // Convert.ToBoolean accepts bools, numbers (nonzero is true) and the strings "true" or
            // "false" in any case; other strings throw FormatException, which lands in the catch
            // and leaves the parameter unchanged.
            bool b = System.Convert.ToBoolean(value);
            ParamBool pb = (ParamBool)this.AcParameter;
            // An unrecognised TypeInfo is only logged; the converted value is still written.
            if (!Enum.IsDefined(typeof(TypeInfoBool), pb.TypeInfo))
            {
              Log.Instance.Error($"Bool Parameter type unknown");
            }
            pb.Value = b;
          }
          else if (AcParameter is ParamDouble)
          {
            double d = System.Convert.ToDouble(value);
            ParamDouble pd = (ParamDouble)this.AcParameter;
            if (!Enum.IsDefined(typeof(TypeInfoDouble), pd.TypeInfo))
            {
              Log.Instance.Error($"Double Parameter type unknown");
            }
            pd.Value = d;
          }
          else if (AcParameter is ParamLong)
          {
            // Convert.ToInt32 rounds doubles to the nearest integer with ties going to even, so
            // 2.6 becomes 3 and 2.5 becomes 2; values outside the Int32 range throw
            // OverflowException, which is logged.
            Int32 i = System.Convert.ToInt32(value);
            ParamLong pl = (ParamLong)this.AcParameter;
            if (!Enum.IsDefined(typeof(TypeInfoLong), pl.TypeInfo))
            {
              Log.Instance.Error($"Long Parameter type unknown");
            }
            pl.Value = i;
          }
          else if (AcParameter is ParamString)
          {
            // Any object is accepted here through Convert.ToString, and unlike the other branches
            // there is no TypeInfo check.
            string s = System.Convert.ToString(value);
            ParamString ps = (ParamString)this.AcParameter;
            ps.Value = s;
          }
          else
          {
            // Reached for IParam classes other than the four handled above, leaving the parameter
            // untouched.
            Log.Instance.Error($"Parameter type unknown");
          }
        }
        catch (System.Exception ex)
        {
          Log.Instance.Exception(ex);
        }

        this.Subassembly.AcSubassembly.DowngradeOpen();
      }
      // Value is read from the host on each access, so after this call it shows the stored result,
      // including any rounding from conversion.
      return this;
    }


    #region overrides

    public override string ToString()
    {
      return $"TkSubassemblyParameter(Name={this.Name}, Value={this.Value})";
    }
    #endregion overrides
  }
}
