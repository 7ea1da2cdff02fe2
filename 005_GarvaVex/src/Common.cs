// The namespace that GarvaVexClass.QuoteSezioniAllargamentoCurva.cs imports; nothing of the part lives in it.
namespace GarvaVex.Common { }
