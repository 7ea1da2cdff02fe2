using System;
using System.Xml.Serialization;

namespace Collaboration.Navisworks.Xsd
{
    [System.Serializable]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [Autodesk.DesignScript.Runtime.SupressImportIntoVM]
    public enum clashstatusType
    {
        @new,
        old,
        @partial,
        ok,
    }
}
