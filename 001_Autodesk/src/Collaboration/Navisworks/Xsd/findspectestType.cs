using System;
using System.Xml.Serialization;

namespace Collaboration.Navisworks.Xsd
{
    [System.Serializable]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [Autodesk.DesignScript.Runtime.SupressImportIntoVM]
    public enum findspectestType
    {
        never,
        attrib,
        no_attrib,
        prop,
        no_prop,
        same_type,
        equals,
        not_equals,
        less_than,
        less_equal,
        greater_equal,
        greater_than,
        contains,
        wildcard,
        within_day,
        within_week,
    }
}
