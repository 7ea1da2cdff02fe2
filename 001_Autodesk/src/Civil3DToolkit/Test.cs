/*
 * Holds one mutable name string, hidden from the Dynamo library, created through a static factory
 * and renamed in place by a chainable setter.
 */
using Autodesk.DesignScript.Runtime;

namespace Civil3DToolkit
{
    [IsVisibleInDynamoLibrary(false)]
    public class Test
    {
        private string _name;

        
        public string Name => _name;
        
        internal Test(string name)
        {
            _name = name;
        }

        
        public static Test ByName(string name)
        {
            return new Test(name);
        }

        
        /// <summary>
        /// Changes this same instance and returns it, so every existing reference sees the new
        /// name.
        /// </summary>
        public Test SetName(string newName)
        {
            _name = newName;
            return this;
        }

        public override string ToString()
        {
            return $"Test(Name={Name})";
        }
    }
}
