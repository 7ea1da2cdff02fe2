// Stand-in for what Dynamo's alignment nodes use of Autodesk.Civil.DatabaseServices beyond the
// road checks: alignment types and creation, station sets, sample lines, superelevation critical
// stations and cant, as the drawing gives them or as computed from the alignment's chain.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.Civil.DatabaseServices
{
    public enum AlignmentType { Centerline = 1, Offset = 2, CurbReturn = 3, Utility = 4, Rail = 5 }
}
