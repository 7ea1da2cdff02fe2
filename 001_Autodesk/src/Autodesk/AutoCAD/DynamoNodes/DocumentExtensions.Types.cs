using System;
using System.Linq;
using System.Reflection;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.DesignScript.Runtime;

namespace Autodesk.AutoCAD.DynamoNodes
{
    public partial class DocumentExtensions
    {
        /// <summary>
        /// Registers the toolkit's wrapper types with the host's object descriptors, so that an
        /// object fetched by handle comes back as its wrapper: each wrapper class built on the
        /// host's node bases with an (object, isDynamoOwned) constructor stands for the kind of
        /// object that constructor takes. Safe to call again.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        public static void AddNewTypes()
        {
            foreach (Type type in typeof(DocumentExtensions).Assembly.GetTypes().Where(t => !t.IsAbstract && typeof(ObjectBase).IsAssignableFrom(t)))
            {
                foreach (ConstructorInfo ctor in type.GetConstructors(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic))
                {
                    ParameterInfo[] p = ctor.GetParameters();
                    if (p.Length == 2 && typeof(DBObject).IsAssignableFrom(p[0].ParameterType) && p[1].ParameterType == typeof(bool))
                        ObjectDescriptors.Register(p[0].ParameterType, (obj, owned) => ctor.Invoke(new object[] { obj, owned }));
                }
            }
        }
    }
}
