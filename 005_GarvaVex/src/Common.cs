// The namespace that GarvaVexClass.2.cs imports; nothing of the part lives in it.
namespace GarvaVex.Common { }
