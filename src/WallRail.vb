Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.CADLink.Database
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.DotNetRoots.Units
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.Profiles
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess

''' <summary>
''' Joint rule for a wall-mounted handrail. Query stores the picked points, Save and Load
''' persist the settings, GetRulePages builds the dialog, and CreateObjects rebuilds the rail,
''' rods or connectors, plates, welds and anchors from those settings.
''' </summary>
Public Class WallRail
    Implements IRule

    ''' <summary>
    ''' Backing field of JointId. It starts as Nothing, and the host has to assign JointId before
    ''' Query or CreateObjects runs, because both of them open the joint from this value.
    ''' </summary>
    Private mJointID As ObjectId = Nothing

    ''' <summary>
    ''' Library name of the rail profile. The rail PolyBeamByCorners uses it, CheckLibEntry tests
    ''' it, and GetRodPoints reads this profile's H1 to move rod starts from the rail centreline to
    ''' its surface. CreateObjects builds nothing while this name is empty or whitespace.
    ''' </summary>
    Public m_sRailProfile As String

    ''' <summary>
    ''' Bend radius set on the rail PolyBeamByCorners before InitialiseGeometry. The fallback
    ''' default is 200. Rods do not use it; each rod takes m_dRodBendRadius instead.
    ''' </summary>
    Public m_dStandardBendRadius As Double

    ''' <summary>
    ''' 0 builds the rail per segment, 1 as one PolyBeam.
    ''' </summary>
    Public m_iAsPolyBeam As Integer

    ''' <summary>
    ''' Library name of the rod profile. Every rod PolyBeamByCorners is built from it, and
    ''' CheckLibEntry tests it. An empty or whitespace value makes CreateObjects build nothing, even
    ''' for connector types that create no rod.
    ''' </summary>
    Public m_sRodProfile As String

    ''' <summary>
    ''' Weld type chosen in the weld type selector. The same value goes to every CreateWeldAt call
    ''' (rail to rod, mount to rod and rail to connector) and to the rail creation in per-segment
    ''' mode.
    ''' </summary>
    Public m_iRodWeld As Integer

    ''' <summary>
    ''' Weld size passed together with m_iRodWeld in each of those calls. The fallback default is 3.
    ''' </summary>
    Public m_dRodWeldSize As Double

    ''' <summary>
    ''' The sign selects the side the supports stand out to. For connector types CreateObjects
    ''' replaces the magnitude from the table.
    ''' </summary>
    Public m_dOffsetFromWall As Double

    ''' <summary>
    ''' Signed. The sign selects whether the rod rises or drops from the rail.
    ''' </summary>
    Public m_dRodConnectionHeight As Double

    ''' <summary>
    ''' Bend radius for each rod PolyBeamByCorners. A rod has an inner corner only when GetRodPoints
    ''' returns three points, that is a height leg followed by an outward leg.
    ''' </summary>
    Public m_dRodBendRadius As Double

    ''' <summary>
    ''' Only GetRodPoints reads this, and only for types below 500. With 0 the rod's rise or drop
    ''' follows the segment's TrueToGround vector; with 1 it follows PerpToSegVec. With 1 the start
    ''' shift is plain H1/2 on every slope, without the slope correction used for 0.
    ''' </summary>
    Public m_iConPerpToRail As Integer

    ''' <summary>
    ''' Selects the CreateObjects branch: below 3 a plate with a rod, 3 to 499 a table special
    ''' part with a rod, 500 and above a table special part without a rod. It is also the Key
    ''' looked up in RULE_WallRail_PlateType.
    ''' </summary>
    Public m_iWallPlateType As Common.eWallMountType

    ''' <summary>
    ''' For plate types this is the plate thickness handed to PlateDetails. It is also the amount
    ''' GetRodPoints deducts from the rod length. Types 3 to 499 pass the table BlockThickness in
    ''' its place.
    ''' </summary>
    Public m_dWallPlateThickness As Double

    ''' <summary>
    ''' Plate width. It is passed to PlateDetails with the length, the three offsets and the
    ''' thickness. Only plate types below 3 use it.
    ''' </summary>
    Public m_dWallPlate_Width_Y As Double

    ''' <summary>
    ''' Plate length handed to PlateDetails. No other calculation in this class reads it.
    ''' </summary>
    Public m_dWallPlate_Length_X As Double

    ''' <summary>
    ''' X offset of the plate, passed unchanged to PlateDetails.
    ''' </summary>
    Public m_dWallPlate_Offset_X As Double

    ''' <summary>
    ''' Y offset of the plate, passed unchanged to PlateDetails.
    ''' </summary>
    Public m_dWallPlate_Offset_Y As Double

    ''' <summary>
    ''' The Z offset is used in three places. PlateDetails receives it, the plate plane is pulled
    ''' back by it from OffsetFromWall, and GetRodPoints deducts its absolute value from the rod
    ''' length. For example, 20 with an offset of 200 puts the plate plane 180 from the rod end.
    ''' </summary>
    Public m_dWallPlate_Offset_Z As Double

    ''' <summary>
    ''' Corner preparation option chosen from RULE_WallRail_PlateType_Cnr. Together with
    ''' m_dCornerPrepValue it is passed only to the plate Create call; special part Create calls do
    ''' not receive either value.
    ''' </summary>
    Public m_iCornerPrep As Integer

    ''' <summary>
    ''' Size that belongs to m_iCornerPrep. The fallback default is 10.
    ''' </summary>
    Public m_dCornerPrepValue As Double

    ''' <summary>
    ''' m_iUserPointCount is the number of picked points. Segments number one fewer, and the
    ''' per-segment lists below are indexed by segment.
    ''' </summary>
    Public m_iSegmentIndex As Integer = 0
    ''' <summary>
    ''' This count also sizes the dialog. Each segment loop runs from 0 to m_iUserPointCount - 2, so
    ''' a count of 0 or 1 gives no segment pages, no Seg_ items written and no per-segment entries
    ''' read back by Load.
    ''' </summary>
    Public m_iUserPointCount As Integer

    ''' <summary>
    ''' Index i of these four lists belongs to the segment from point i to point i + 1.
    ''' CreateObjects reads them with the same index it uses for PointsOffset.
    ''' </summary>
    Public m_lstdMaxSpacing As New List(Of Double)

    ''' <summary>
    ''' Distance from the segment start to the first support. GetWallPlateSpacingCount receives it,
    ''' and each support is then placed at this value plus its index times the returned spacing.
    ''' </summary>
    Public m_lstdStartOffset As New List(Of Double)

    ''' <summary>
    ''' Distance kept clear at the segment end. Only GetWallPlateSpacingCount reads it, so it takes
    ''' effect through the spacing and count that call returns.
    ''' </summary>
    Public m_lstdEndOffset As New List(Of Double)

    ''' <summary>
    ''' Saved and loaded as Seg_i_VerticalAlign and set to 1 for every default entry. The segment
    ''' pages add no dialog control for it.
    ''' </summary>
    Public m_lstiVerticalAlign As New List(Of Integer)

    ''' <summary>
    ''' Copied into every anchor pattern. The item names match the keys given to
    ''' AddAnchorSelector.
    ''' </summary>
    Public sAnchorType As String = ""
    Public sAnchorGrade As String = ""
    Public sAnchorAss As String = ""
    ''' <summary>
    ''' Diameter and length are copied into ScrewDiameter and ScrewLength of each pattern. In the
    ''' fallback path of loadDefaultValues, GetAnchorDefaults fills all five anchor fields by
    ''' reference, in the order type, assembly, grade, diameter, length.
    ''' </summary>
    Public dAnchorDia As Double = 0.0
    Public dAnchorLength As Double = 0.0

    ''' <summary>
    ''' 0 is a rectangular pattern, 1 a circle, 2 three anchors, 3 and 4 diagonal pairs.
    ''' </summary>
    Public m_iHolePattern As Integer
    ''' <summary>
    ''' The meaning of DX depends on the pattern. For 0 it becomes the AnchorPattern Dx spacing. For
    ''' 1 it is the circle diameter, with anchors DX/2 from the centre. For 2 to 4 each anchor sits
    ''' DX/2 to either side. With DX 70 that half distance is 35.
    ''' </summary>
    Public m_dHolePattern_DX As Double
    ''' <summary>
    ''' For pattern 0, DY becomes the AnchorPattern Dy. For patterns 2 to 4, anchors sit DY/2 above
    ''' or below the origin. Pattern 1 places no anchor by DY, and Load sets it to 0 for circles
    ''' read from a version 1 file.
    ''' </summary>
    Public m_dHolePattern_DY As Double
    ''' <summary>
    ''' Entered as an angle and converted with DegreesToRadians in CreateObjects.
    ''' </summary>
    Public m_dHolePattern_Rotation As Double
    ''' <summary>
    ''' For the circle pattern this is the number of anchors; for pattern 0 it is the column
    ''' count.
    ''' </summary>
    Public m_iHolePattern_NX As Integer
    ''' <summary>
    ''' Row count of the anchor grid. Only pattern 0 uses it, because it is the only pattern where
    ''' CreateRectAnchorsAt builds a full grid; every other pattern creates single-bolt patterns.
    ''' </summary>
    Public m_iHolePattern_NY As Integer

    ''' <summary>
    ''' Interactive step. It picks the points, tests the layout, stores the points as joint inputs
    ''' and fills in default settings. CreateObjects takes its rail path only from the inputs
    ''' attached here. GetRulePages sizes its segment pages from the count made here or restored by
    ''' Load.
    ''' </summary>
    Public Sub Query(UI As IUI) Implements IRule.Query
        ' Returns the picked points. With fewer than two, control goes straight to the final Else,
        ' which throws.
        Dim ptList As List(Of Point3d) = DebugUtilities.GetSelectionPrompt(Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance)
        Dim inputs As List(Of FilerObject)
        Dim given As IJoint
        ' At least two points are needed for one segment. Fewer points, or a layout that fails
        ' the constructability test, raises the same InvalidOperationException.
        If ptList.Count >= 2 Then
            ' Filled in picking order, so input i is point i and segment i joins inputs i and i +
            ' 1.
            inputs = New List(Of FilerObject)
            ' Segment data is built here only for the constructability test. CreateObjects
            ' derives its geometry again from the stored points.
            Dim mSegmentData As List(Of SegementData) = Common.GetSegmentData(ptList)
            ' The test sees the geometry before anything is written, so a rejected layout leaves
            ' no points in the database and no change to the count.
            If Common.TestSegDataForConstructability(mSegmentData, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance) = True Then

                'user point counting must be 2 otherwise Invalid input
                For Each ptm As Point3d In ptList
                    Dim userpoint As New UserDefinedPoint(ptm)
                    ' Each point is stored before it is added to the list, so SetInputObjects
                    ' receives objects that already exist in the database.
                    userpoint.WriteToDb()
                    inputs.Add(userpoint)
                    ' The count must end equal to the number of stored inputs. Save, Load and
                    ' the per-segment pages all loop on it.
                    m_iUserPointCount += 1
                Next
                ' Must run after the points are counted, because the default per-segment lists
                ' are sized from m_iUserPointCount.
                loadDefaultValues()

                ' The joint is opened only after every point is stored and counted and the
                ' defaults are loaded. If the open yields Nothing, no inputs are attached, but the
                ' points stay stored and the count stays raised.
                given = DatabaseManager.Open(JointId)
                If Not IsNothing(given) Then
                    ' Every input point is registered with the same value 1.
                    given.SetInputObjects(inputs.AsEnumerable, Enumerable.Repeat(1, inputs.Count).ToArray)
                End If
            Else
                ' Thrown before any point is written, counted or defaulted, so the instance keeps
                ' the state it had before Query.
                Throw New InvalidOperationException(Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190023))
            End If
        Else
            ' Uses the same message id as the failed constructability test, so both failures carry
            ' the same text.
            Throw New InvalidOperationException(Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190023))
        End If
    End Sub

    ''' <summary>
    ''' Writes the version first, then each setting as a named item, then the per-segment items.
    ''' UserPointCount is among the scalar items, so Load knows how many Seg_ blocks to expect
    ''' before it reaches them.
    ''' </summary>
    Public Sub Save(Filer As IFiler) Implements IRule.Save
        ' Load reads items by these names, and GetRulePages uses the same names for its
        ' controls. A name changed in one place only is no longer linked to the others.
        Filer.WriteVersion(2)
        Filer.WriteItem(m_sRailProfile, "RailProfile")
        Filer.WriteItem(m_dStandardBendRadius, "StandardBendRadius")
        Filer.WriteItem(m_iAsPolyBeam, "AsPolyBeam")
        Filer.WriteItem(m_sRodProfile, "RodProfile")
        Filer.WriteItem(m_iRodWeld, "RodWeld")
        Filer.WriteItem(m_dRodWeldSize, "RodWeldSize")
        Filer.WriteItem(m_dOffsetFromWall, "OffsetFromWall")
        Filer.WriteItem(m_dRodConnectionHeight, "RodConnectionHeight")
        Filer.WriteItem(m_dRodBendRadius, "RodBendRadius")
        Filer.WriteItem(m_iConPerpToRail, "ConPerpToRail")
        ' The enum is written as its number, and Load reads it back through Convert.ToInt32.
        Filer.WriteItem(m_iWallPlateType, "WallPlateType")
        Filer.WriteItem(m_dWallPlateThickness, "WallPlateThickness")
        Filer.WriteItem(m_dWallPlate_Width_Y, "WallPlate_Width_Y")
        Filer.WriteItem(m_dWallPlate_Length_X, "WallPlate_Length_X")
        Filer.WriteItem(m_dWallPlate_Offset_X, "WallPlate_Offset_X")
        Filer.WriteItem(m_dWallPlate_Offset_Y, "WallPlate_Offset_Y")
        Filer.WriteItem(m_dWallPlate_Offset_Z, "WallPlate_Offset_Z")
        Filer.WriteItem(m_iCornerPrep, "CornerPrep")
        Filer.WriteItem(m_dCornerPrepValue, "CornerPrepValue")
        Filer.WriteItem(m_iSegmentIndex, "SegmentIndex")
        ' Must equal the number of joint inputs, because the segment loop below, Load and the
        ' dialog page loop all take their length from it.
        Filer.WriteItem(m_iUserPointCount, "UserPointCount")

        Filer.WriteItem(sAnchorType, "AnchorType")
        Filer.WriteItem(sAnchorGrade, "AnchorGrade")
        Filer.WriteItem(sAnchorAss, "AnchorAss")
        Filer.WriteItem(dAnchorDia, "AnchorDia")
        Filer.WriteItem(dAnchorLength, "AnchorLength")

        Filer.WriteItem(m_iHolePattern, "HolePattern")
        Filer.WriteItem(m_dHolePattern_DX, "HolePatternDX")
        Filer.WriteItem(m_dHolePattern_DY, "HolePatternDY")
        Filer.WriteItem(m_iHolePattern_NX, "HolePatternNX")
        Filer.WriteItem(m_iHolePattern_NY, "HolePatternNY")
        ' Written as its own item in version 2. Load reads it unless the file is version 1 and the
        ' pattern is the circle.
        Filer.WriteItem(m_dHolePattern_Rotation, "HolePattern_Rotation")

        ' One entry set per segment, i.e. per pair of consecutive points. Three points write
        ' Seg_0_ and Seg_1_. The four lists must each hold at least m_iUserPointCount - 1
        ' items.
        For i As Integer = 0 To m_iUserPointCount - 2
            Dim SectionName As String = "Seg_" & i.ToString & "_"
            Filer.WriteItem(m_lstdMaxSpacing(i), SectionName & "MaxSpacing")
            Filer.WriteItem(m_lstdStartOffset(i), SectionName & "StartOffset")
            Filer.WriteItem(m_lstdEndOffset(i), SectionName & "EndOffset")
            Filer.WriteItem(m_lstiVerticalAlign(i), SectionName & "VerticalAlign")
        Next
    End Sub

    Public Sub Load(Filer As IFiler) Implements IRule.Load
        ' Version 2 is what Save writes. Version 1 changes only how the hole pattern items
        ' below are read.
        Dim VersionNo As Integer : VersionNo = Filer.ReadVersion
        m_sRailProfile = Filer.ReadItem("RailProfile")
        m_dStandardBendRadius = Convert.ToDouble(Filer.ReadItem("StandardBendRadius"))
        m_iAsPolyBeam = Convert.ToInt32(Filer.ReadItem("AsPolyBeam"))
        m_sRodProfile = Filer.ReadItem("RodProfile")
        m_iRodWeld = Convert.ToInt32(Filer.ReadItem("RodWeld"))
        m_dRodWeldSize = Convert.ToDouble(Filer.ReadItem("RodWeldSize"))
        m_dOffsetFromWall = Convert.ToDouble(Filer.ReadItem("OffsetFromWall"))
        m_dRodConnectionHeight = Convert.ToDouble(Filer.ReadItem("RodConnectionHeight"))
        m_dRodBendRadius = Convert.ToDouble(Filer.ReadItem("RodBendRadius"))
        m_iConPerpToRail = Convert.ToInt32(Filer.ReadItem("ConPerpToRail"))
        ' The number is assigned to the enum-typed field directly. CreateObjects picks its branch
        ' from the range of this number, so a named member is not needed for the value to take
        ' effect.
        m_iWallPlateType = Convert.ToInt32(Filer.ReadItem("WallPlateType"))
        m_dWallPlateThickness = Convert.ToDouble(Filer.ReadItem("WallPlateThickness"))
        m_dWallPlate_Width_Y = Convert.ToDouble(Filer.ReadItem("WallPlate_Width_Y"))
        m_dWallPlate_Length_X = Convert.ToDouble(Filer.ReadItem("WallPlate_Length_X"))
        m_dWallPlate_Offset_X = Convert.ToDouble(Filer.ReadItem("WallPlate_Offset_X"))
        m_dWallPlate_Offset_Y = Convert.ToDouble(Filer.ReadItem("WallPlate_Offset_Y"))
        m_dWallPlate_Offset_Z = Convert.ToDouble(Filer.ReadItem("WallPlate_Offset_Z"))
        m_iCornerPrep = Convert.ToInt32(Filer.ReadItem("CornerPrep"))
        m_dCornerPrepValue = Convert.ToDouble(Filer.ReadItem("CornerPrepValue"))
        m_iSegmentIndex = Convert.ToInt32(Filer.ReadItem("SegmentIndex"))
        ' Read before the segment loop, whose upper bound it sets. A file saved with 3 points
        ' leads to reads of Seg_0_ and Seg_1_.
        m_iUserPointCount = Convert.ToInt32(Filer.ReadItem("UserPointCount"))

        sAnchorType = Filer.ReadItem("AnchorType")
        sAnchorGrade = Filer.ReadItem("AnchorGrade")
        sAnchorAss = Filer.ReadItem("AnchorAss")
        dAnchorDia = Convert.ToDouble(Filer.ReadItem("AnchorDia"))
        dAnchorLength = Convert.ToDouble(Filer.ReadItem("AnchorLength"))

        m_iHolePattern = Convert.ToInt32(Filer.ReadItem("HolePattern"))
        m_dHolePattern_DX = Convert.ToDouble(Filer.ReadItem("HolePatternDX"))
        ' In version 1 the HolePatternDY item held the rotation when the pattern was circular
        ' (1). It is read into a temporary value and placed once the version is known.
        Dim dDYOrRotation As Double = Convert.ToDouble(Filer.ReadItem("HolePatternDY"))
        m_iHolePattern_NX = Convert.ToInt32(Filer.ReadItem("HolePatternNX"))
        m_iHolePattern_NY = Convert.ToInt32(Filer.ReadItem("HolePatternNY"))

        '// backward compatibilty
        If VersionNo = 1 AndAlso m_iHolePattern = 1 Then
            ' For example, a version 1 circle with a stored HolePatternDY of 45 ends with rotation
            ' 45 and DY 0. The HolePattern_Rotation item is not read in this case.
            m_dHolePattern_DY = 0.0
            m_dHolePattern_Rotation = dDYOrRotation
        Else
            m_dHolePattern_DY = dDYOrRotation
            ' Version 2 files, and version 1 files with any other pattern, keep DY as stored and
            ' read the separate rotation item.
            m_dHolePattern_Rotation = Convert.ToDouble(Filer.ReadItem("HolePattern_Rotation"))
        End If

        ' Entries are overwritten when the list already has them and appended otherwise. Load
        ' therefore works on a fresh instance with empty lists as well as after defaults were
        ' filled.
        For i As Integer = 0 To m_iUserPointCount - 2
            Dim SectionName As String = "Seg_" & i.ToString & "_"
            If (i < m_lstdMaxSpacing.Count) Then
                m_lstdMaxSpacing(i) = Convert.ToDouble(Filer.ReadItem(SectionName & "MaxSpacing"))
            Else
                m_lstdMaxSpacing.Add(Convert.ToDouble(Filer.ReadItem(SectionName & "MaxSpacing")))
            End If

            If (i < m_lstdStartOffset.Count) Then
                m_lstdStartOffset(i) = Convert.ToDouble(Filer.ReadItem(SectionName & "StartOffset"))
            Else
                m_lstdStartOffset.Add(Convert.ToDouble(Filer.ReadItem(SectionName & "StartOffset")))
            End If

            If (i < m_lstdEndOffset.Count) Then
                m_lstdEndOffset(i) = Convert.ToDouble(Filer.ReadItem(SectionName & "EndOffset"))
            Else
                m_lstdEndOffset.Add(Convert.ToDouble(Filer.ReadItem(SectionName & "EndOffset")))
            End If

            If (i < m_lstiVerticalAlign.Count) Then
                m_lstiVerticalAlign(i) = Convert.ToInt32(Filer.ReadItem(SectionName & "VerticalAlign"))
            Else
                m_lstiVerticalAlign.Add(Convert.ToInt32(Filer.ReadItem(SectionName & "VerticalAlign")))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each control is bound to a field through its name string. The number of segment pages comes
    ''' from m_iUserPointCount when this runs, so three points give the three fixed pages plus two
    ''' segment pages, five in all.
    ''' </summary>
    Public Sub GetRulePages(Builder As IRuleUIBuilder) Implements IRule.GetRulePages
        Builder.SheetPromptId = 190150
        Builder.FirstPageBitmapIdx = 190007
        Builder.SheetDimension = IRuleUIBuilder.eSheetDimension.kLarge

        ' Fixed pages cover rail and rod, wall plate, and anchors. One more page per segment
        ' follows below.
        Dim Page0 As Integer = Builder.BuildRulePage(190151, 0, 190008)

        ' One-entry shape list for the rail selector. The rod selector below gets its own
        ' one-entry list, so the two profile pickers offer different shapes.
        Dim AllowedShapes As New List(Of String)
        AllowedShapes.Add("O")
        Builder.AddSelector(Page0, IRuleUIBuilder.eSelectorType.kProfile, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190157),
                            "RailProfile", Common.GetJointsGUIAllowedShapeRestriction("RailProfile", AllowedShapes))
        Builder.AddTextBox(Page0, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190159), "StandardBendRadius", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddCheckBox(Page0, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190160), "AsPolyBeam")

        Dim AllowedRodShapes As New List(Of String)
        AllowedRodShapes.Add("D")
        Builder.AddSelector(Page0, IRuleUIBuilder.eSelectorType.kProfile, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190161), "RodProfile",
                            Common.GetJointsGUIAllowedShapeRestriction("RodProfile", AllowedRodShapes))

        Builder.AddTextBox(Page0, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190162), "OffsetFromWall", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(Page0, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190163), "RodConnectionHeight", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(Page0, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190164), "RodBendRadius", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddCheckBox(Page0, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190165), "ConPerpToRail")

        ' Weld type selector with an empty restriction array. The chosen value reaches m_iRodWeld
        ' through the RodWeld name.
        Builder.AddSelector(Page0, IRuleUIBuilder.eSelectorType.kWeldType, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190166), "RodWeld", New String() {})
        ' The weld size box uses the same label id as the weld type selector above.
        Builder.AddTextBox(Page0, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190166), "RodWeldSize", GetType(Double), Unit.eUnitType.kDistance)

        Dim Page1 As Integer = Builder.BuildRulePage(190152, 0, 190009)
        ' The options are read from the same table that CreateObjects later filters by Key. That
        ' shared table lets a chosen type find its BlockName, offsets and IsUnderSide row.
        Builder.AddSelectorCustom(Page1, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190167), "WallPlateType",
                            "RULE_WallRail_PlateType")
        Builder.AddTextBox(Page1, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190168), "WallPlateThickness", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(Page1, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190169), "WallPlate_Width_Y", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(Page1, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190170), "WallPlate_Length_X", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(Page1, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190171), "WallPlate_Offset_X", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(Page1, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190172), "WallPlate_Offset_Y", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(Page1, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190173), "WallPlate_Offset_Z", GetType(Double), Unit.eUnitType.kDistance)

        ' Corner options come from a separate table. The chosen number reaches the plate Create
        ' call unchanged.
        Builder.AddSelectorCustom(Page1, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190174), "CornerPrep",
                            "RULE_WallRail_PlateType_Cnr")

        Builder.AddTextBox(Page1, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190175), "CornerPrepValue", GetType(Double), Unit.eUnitType.kDistance)

        Dim Page2 As Integer = Builder.BuildRulePage(190153, 0, 190010)
        ' The names are passed in the order type, grade, diameter, assembly, length.
        ' GetAnchorDefaults fills the same fields in a different order, so each call must be read
        ' by its own signature.
        Builder.AddAnchorSelector(Page2, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190179), "AnchorType", "AnchorGrade", "AnchorDia", "AnchorAss", "AnchorLength")
        Builder.AddSelectorCustom(Page2, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190180), "HolePattern", "RULE_WallRail_HolePattern")
        Builder.AddTextBox(Page2, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190181), "HolePatternDX", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(Page2, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190182), "HolePatternDY", GetType(Double), Unit.eUnitType.kDistance)
        ' NX and NY are integer boxes without a unit. NX also serves as the anchor count of the
        ' circle pattern.
        Builder.AddTextBox(Page2, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190183), "HolePatternNX", GetType(Integer))
        Builder.AddTextBox(Page2, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190184), "HolePatternNY", GetType(Integer))
        ' Angle unit. CreateObjects converts this value with DegreesToRadians before rotating.
        Builder.AddTextBox(Page2, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190185), "HolePattern_Rotation", GetType(Double), Unit.eUnitType.kAngle)

        ' One page per segment, with controls named Seg_i_ as used in Save and Load.
        For i As Integer = 0 To m_iUserPointCount - 2
            ' Each segment page offers only the start offset, maximum spacing and end offset. The
            ' vertical alignment item has no control.
            Dim SectionPageCounter As Integer = Builder.BuildRulePage(190154, 1, 190011)
            Builder.AddTextBox(SectionPageCounter, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190177), "Seg_" & i.ToString & "_StartOffset", GetType(Double), Unit.eUnitType.kDistance)
            Builder.AddTextBox(SectionPageCounter, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190158), "Seg_" & i.ToString & "_MaxSpacing", GetType(Double), Unit.eUnitType.kDistance)
            Builder.AddTextBox(SectionPageCounter, Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190178), "Seg_" & i.ToString & "_EndOffset", GetType(Double), Unit.eUnitType.kDistance)
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the rail from the stored points, then walks each offset segment and places supports
    ''' at the spacing returned for it. For each support the wall plate type picks one of three
    ''' builds: rod plus plate, rod plus table special part, or table connector alone. Each build is
    ''' followed by welds and anchors. Created objects are collected in CreatedObjects and handed to
    ''' the joint at the end.
    ''' </summary>
    Public Sub CreateObjects() Implements IRule.CreateObjects
        ' VerticalOffSet receives the table BlockThickness. For types 3 to 499 it is passed to
        ' GetRodPoints where plate types pass the plate thickness.
        Dim VerticalOffSet As Double
        ' BracketXOffset and BracketYOffset place a connector's anchor base point. The X offset
        ' runs along the anchor direction; the Y offset runs back along CreatedZVector.
        Dim BracketXOffset As Double
        Dim BracketYOffset As Double
        ' IsUnderSide from the table. Only the value 1 moves a connector; any other value leaves
        ' it on the rail point.
        Dim UndersideAttached As Integer

        Dim given As IJoint = TryCast(DatabaseManager.Open(JointId), IJoint)

        Dim inputs As IEnumerable(Of FilerObject) = given.InputObjects

        ' Collects each object made below with its role name and running number. The list is
        ' handed to the joint even when the guard stops construction early.
        Dim CreatedObjects As New List(Of CreatedObjectInformation)
        Try
            ' Without two inputs and both profile names set, nothing is built and an empty
            ' list is handed to the joint.
            If inputs.Count > 1 AndAlso Not String.IsNullOrWhiteSpace(m_sRailProfile) AndAlso
                    Not String.IsNullOrWhiteSpace(m_sRodProfile) Then
                '-----------------------------------------------
                'rail is a polybeam
                Dim polyBeamByCorners As New PolyBeamByCorners(m_sRailProfile)
                ' Inputs are the points stored by Query, in picking order, and that order
                ' defines the rail path.
                For Index As Integer = 0 To inputs.Count - 1
                    ' Query stores only UserDefinedPoint inputs, so the cast is expected to
                    ' succeed for each input.
                    Dim InputPoint As UserDefinedPoint = TryCast(inputs.ElementAt(Index), UserDefinedPoint)
                    polyBeamByCorners.AddNextPoint = InputPoint.Point
                Next

                ' Role counters passed to the create calls. Rods share ResSupportCounter with the
                ' plates or special parts; connectors, welds and anchors each have their own
                ' counter. All of them are declared outside the loops, so numbering runs on across
                ' supports and segments.
                Dim ResSupportCounter As Integer = 0
                Dim ResConnectorCounter As Integer = 0
                Dim ResWeldCounter As Integer = 0
                Dim ResAnchorCounter As Integer = 0

                ' Guards against a path with fewer than two corners after the points were added.
                If (polyBeamByCorners.PointCount >= 2) Then
                    ' Special part block name for types 3 and up. It stays empty when no table row
                    ' matches.
                    Dim sConnector As String = ""
                    ' If no row matches, sConnector stays empty and VerticalOffSet,
                    ' BracketXOffset, BracketYOffset and UndersideAttached keep their default
                    ' 0.
                    Dim SpecialPartRows As DataRow() = Common.GetTableDataFilteredByColumn("RULE_WallRail_PlateType", "Key", m_iWallPlateType)

                    If (SpecialPartRows.Count > 0) Then
                        ' When the Key occurs in more than one row, only the first matching row is
                        ' read.
                        sConnector = SpecialPartRows(0)("BlockName")

                        VerticalOffSet = SpecialPartRows(0)("BlockThickness")
                        BracketXOffset = SpecialPartRows(0)("AnchorXOffset")
                        BracketYOffset = SpecialPartRows(0)("AnchorYOffset")

                        ' IsUnderSide is read for every matching row, but only the connector
                        ' branches act on it.
                        UndersideAttached = SpecialPartRows(0)("IsUnderSide")

                        ' Connector types take the wall offset magnitude from the table and
                        ' keep only the user's sign. For example -200 with a BlockOffsetToWall
                        ' of 85 becomes -85. This writes the member field, so the value saved
                        ' afterwards is the table magnitude.
                        If (m_iWallPlateType >= Common.eWallMountType.eWallMount_SpecialPart) Then
                            Dim TempOffset As Double = Math.Abs(SpecialPartRows(0)("BlockOffsetToWall"))
                            m_dOffsetFromWall = If(m_dOffsetFromWall < 0.0, -TempOffset, TempOffset)
                            BracketYOffset = SpecialPartRows(0)("AnchorYOffset")
                        End If
                    End If

                    ' Bend radius and offset are set before InitialiseGeometry. PointsOffset,
                    ' read below for every segment, is used only after it.
                    polyBeamByCorners.BendRadius = m_dStandardBendRadius
                    polyBeamByCorners.OffSet = m_dOffsetFromWall
                    polyBeamByCorners.InitialiseGeometry()


                    ' 0 builds the rail as separate members per segment, collected in
                    ' ResGrabRail. 1 builds a single PolyBeam that all rods weld to. Any other
                    ' value creates nothing.
                    Select Case m_iAsPolyBeam
                        Case 0 '-----------------------------------------------------

                            Dim ResGrabRail As New List(Of FilerObject)
                            ' Creates one member per segment into ResGrabRail and also receives
                            ' the weld type, size and ResWeldCounter. When it returns False, this
                            ' mode makes no supports at all.
                            If polyBeamByCorners.Create(CreatedObjects,
                                ResGrabRail, "grabrail",
                                1, m_iRodWeld, m_dRodWeldSize, ResWeldCounter) Then
                                ' One pass per segment of the offset rail. The index must
                                ' match the per-segment lists, polyBeamByCorners(index) and
                                ' ResGrabRail(index).
                                For index As Integer = 0 To polyBeamByCorners.PointsOffset.Count - 2
                                    ' Start of segment index on the offset path. All support
                                    ' distances along this segment are measured from here.
                                    Dim sPointA As Point3d = polyBeamByCorners.PointsOffset(index)
                                    ' Not normalised: its length is the segment length. The same
                                    ' vector is the rail direction handed to GetRodPoints and
                                    ' CreateWallMount.
                                    Dim ptVector As Vector3d = polyBeamByCorners.PointsOffset(index + 1).Subtract(sPointA)
                                    Dim OutSpcSpacing As Double = 0.0
                                    Dim OutSpcCount As Integer = 0

                                    ' GetRodPoints sets this to the signed shift of the first rod
                                    ' point, or to half the rail depth for connector types. After
                                    ' that call, only the connector branch reads it.
                                    Dim distance As Double = 0.0
                                    ' Support k sits at StartOffset + k * spacing from the
                                    ' segment start. For example start 300 with spacing 1700
                                    ' places supports at 300, 2000 and 3700.
                                    Common.GetWallPlateSpacingCount(sPointA, polyBeamByCorners.PointsOffset(index + 1), m_lstdStartOffset(index), m_lstdEndOffset(index), _
                                                                    m_lstdMaxSpacing(index), OutSpcSpacing, OutSpcCount)

                                    ' A count of 0 leaves the segment without supports.
                                    For index2 As Integer = 0 To OutSpcCount - 1
                                        ' Declared per support, so no direction from the previous
                                        ' support carries into GetRodPoints.
                                        Dim RodXDirInbound As Vector3d = Nothing
                                        Dim RodYDirInbound As Vector3d = Nothing

                                        Select Case m_iWallPlateType
                                            Case Is < 3

                                                ' Vertical segments get no supports. Continue For
                                                ' skips to the next support position, and since the
                                                ' alignment is per segment, every position of this
                                                ' segment is skipped.
                                                If polyBeamByCorners(index).Alignment = Common.WallRail_SegementData.HR_Seg_Align_Vertical Then Continue For
                                                ' Plate types deduct the user plate thickness from
                                                ' the rod length. Types 3 to 499 deduct the table
                                                ' BlockThickness (VerticalOffSet) instead.
                                                Dim RodPoints As List(Of Point3d) = GetRodPoints(sPointA, ptVector, polyBeamByCorners(index),
                                                                                         index2 * OutSpcSpacing + m_lstdStartOffset(index),
                                                                                         m_dWallPlateThickness, RodXDirInbound, RodYDirInbound, distance)

                                                ' A fresh rod path for each support, built from the
                                                ' two or three points that GetRodPoints returned.
                                                Dim RodBeamByCorners As New PolyBeamByCorners(m_sRodProfile)
                                                Dim ResRod As PolyBeam = Nothing

                                                RodBeamByCorners.AddPoints = RodPoints
                                                RodBeamByCorners.BendRadius = m_dRodBendRadius
                                                RodBeamByCorners.InitialiseGeometry()

                                                ' When the rod cannot be created, the plate, welds
                                                ' and anchors of this support are skipped as well.
                                                If (RodBeamByCorners.Create(CreatedObjects, ResRod, "Typical_Lacing", ResSupportCounter)) Then

                                                    ' calculate plate orientation at rod
                                                    Dim WallMountObject As New CreateWallMount(RodPoints.Last, ptVector, RodXDirInbound.Negate, RodYDirInbound)
                                                    ' The stored type, 0 to 2 in this branch, is passed
                                                    ' on unchanged, so CreateWallMount receives the
                                                    ' plate kind the user chose.
                                                    WallMountObject.WallMountType = m_iWallPlateType

                                                    ' The plate plane passes through the rod end, moved
                                                    ' along RodYDirInbound by OffsetFromWall -
                                                    ' WallPlate_Offset_Z. Its normal is the reversed rod
                                                    ' X direction.
                                                    WallMountObject.PlatePlane = New Plane(Common.GetPointInDirection(RodPoints.Last, RodYDirInbound, m_dOffsetFromWall - m_dWallPlate_Offset_Z), RodXDirInbound.Negate)    'where the Wall Plate is located, Param = Center Location and Normal of Plate 
                                                    ' PlateDetails takes thickness, length, width and
                                                    ' the three offsets in this order. Note that Save
                                                    ' writes width before length.
                                                    WallMountObject.PlateDetails(m_dWallPlateThickness, m_dWallPlate_Length_X, m_dWallPlate_Width_Y, m_dWallPlate_Offset_X, m_dWallPlate_Offset_Y, m_dWallPlate_Offset_Z)

                                                    Dim ResWallMount As Plate = Nothing
                                                    ' Welds and anchors are made only when the plate was
                                                    ' created. The rail-to-rod weld goes at the first
                                                    ' rod point and the plate-to-rod weld at the last.
                                                    If (WallMountObject.Create(CreatedObjects, "Plate", ResSupportCounter, ResWallMount, m_iCornerPrep, m_dCornerPrepValue)) Then

                                                        Common.CreateWeldAt(CreatedObjects, m_iRodWeld, m_dRodWeldSize, ResGrabRail(index), ResRod, RodPoints.First, Vector3d.kXAxis, Vector3d.kYAxis, ResWeldCounter)
                                                        Common.CreateWeldAt(CreatedObjects, m_iRodWeld, m_dRodWeldSize, ResWallMount, ResRod, RodPoints.Last, Vector3d.kXAxis, Vector3d.kYAxis, ResWeldCounter)

                                                        ' wall plate
                                                        Dim PlateXDirection As Vector3d = Common.GetVectorInverse(WallMountObject.CreatedXVector, False)
                                                        ' The plate frame swaps the created axes. The
                                                        ' anchors' second axis is CreatedYVector, and the
                                                        ' circle pattern below rotates about CreatedZVector.
                                                        Dim PlateZDirection As Vector3d = WallMountObject.CreatedYVector
                                                        Dim PlateYDirection As Vector3d = WallMountObject.CreatedZVector
                                                        ' wallcon
                                                        Select Case (m_iHolePattern)
                                                            Case 0
                                                                ' Passing Nothing for the Boolean gives False, so
                                                                ' the full NX by NY pattern from CreateRectAnchorsAt
                                                                ' is used.
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, WallMountObject.CreatedOrigin, Common.GetVectorInverse(PlateXDirection, False), PlateZDirection, ResAnchorCounter, Nothing)
                                                            Case 1
                                                                Dim CircOrigin As Point3d = WallMountObject.CreatedOrigin
                                                                ' Even angular step in radians. NX 4 gives 90 degree
                                                                ' steps, so with rotation 0 the anchors sit at 0,
                                                                ' 90, 180 and 270 degrees at radius DX/2, e.g. 35
                                                                ' for DX 70. NX 0 divides a Double by zero without
                                                                ' an exception, and the loop then runs no times.
                                                                Dim AngleOffset As Double = Common.DegreesToRadians(360.0 / m_iHolePattern_NX)
                                                                ' NX anchors, each a single-bolt pattern. For
                                                                ' example, NX 3 with rotation 30 gives 120 degree
                                                                ' steps at 30, 150 and 270 degrees.
                                                                For iRad As Integer = 0 To m_iHolePattern_NX - 1
                                                                    Dim RadVector As New Vector3d(PlateXDirection)
                                                                    ' Each anchor direction is PlateXDirection turned
                                                                    ' about PlateYDirection by the step angle plus the
                                                                    ' converted rotation.
                                                                    RadVector = RadVector.RotateBy(iRad * AngleOffset + Common.DegreesToRadians(m_dHolePattern_Rotation), PlateYDirection)
                                                                    Dim CircPoint As Point3d = Common.GetPointInDirection(CircOrigin, RadVector, m_dHolePattern_DX / 2.0)

                                                                    ' Each circle anchor is a single bolt, so NX and NY
                                                                    ' do not multiply here.
                                                                    CreateRectAnchorsAt(CreatedObjects, ResWallMount, CircPoint, Common.GetVectorInverse(PlateXDirection, False), PlateZDirection, ResAnchorCounter, True)
                                                                Next

                                                            ' Pattern 2 puts two anchors at -DY/2 along
                                                            ' PlateZDirection, DX/2 to either side, and one
                                                            ' centred at +DY/2. DX 70 and DY 100 give (-35,
                                                            ' -50), (35, -50) and (0, 50).
                                                            Case 2
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, PlateXDirection, -m_dHolePattern_DX / 2.0), PlateZDirection, -m_dHolePattern_DY / 2.0), Common.GetVectorInverse(PlateXDirection, False), PlateZDirection, ResAnchorCounter, True)
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, PlateXDirection, m_dHolePattern_DX / 2.0), PlateZDirection, -m_dHolePattern_DY / 2.0), Common.GetVectorInverse(PlateXDirection, False), PlateZDirection, ResAnchorCounter, True)
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(WallMountObject.CreatedOrigin, PlateZDirection, m_dHolePattern_DY / 2.0), Common.GetVectorInverse(PlateXDirection, False), PlateZDirection, ResAnchorCounter, True)

                                                            ' Two anchors on one diagonal, at (-DX/2, +DY/2) and
                                                            ' (+DX/2, -DY/2). For example, DX 70 and DY 100 give
                                                            ' (-35, 50) and (35, -50).
                                                            Case 3 'z
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, PlateXDirection, -m_dHolePattern_DX / 2.0), PlateZDirection, m_dHolePattern_DY / 2.0), Common.GetVectorInverse(PlateXDirection, False), PlateZDirection, ResAnchorCounter, True)
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, PlateXDirection, m_dHolePattern_DX / 2.0), PlateZDirection, -m_dHolePattern_DY / 2.0), Common.GetVectorInverse(PlateXDirection, False), PlateZDirection, ResAnchorCounter, True)

                                                            ' The other diagonal, at (+DX/2, +DY/2) and (-DX/2,
                                                            ' -DY/2). For example, DX 70 and DY 100 give (35,
                                                            ' 50) and (-35, -50).
                                                            Case 4 '/
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, PlateXDirection, m_dHolePattern_DX / 2.0), PlateZDirection, m_dHolePattern_DY / 2.0), Common.GetVectorInverse(PlateXDirection, False), PlateZDirection, ResAnchorCounter, True)
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, PlateXDirection, -m_dHolePattern_DX / 2.0), PlateZDirection, -m_dHolePattern_DY / 2.0), Common.GetVectorInverse(PlateXDirection, False), PlateZDirection, ResAnchorCounter, True)
                                                        End Select
                                                    End If


                                                End If
                                            ' Types 3 to 499 build a rod as for plates, but the
                                            ' rod ends at a table special part instead of a plate.
                                            Case 3 To 499

                                                If polyBeamByCorners(index).Alignment = Common.WallRail_SegementData.HR_Seg_Align_Vertical Then Continue For
                                                Dim RodPoints As List(Of Point3d) = GetRodPoints(sPointA, ptVector, polyBeamByCorners(index),
                                                                                         index2 * OutSpcSpacing + m_lstdStartOffset(index),
                                                                                         VerticalOffSet, RodXDirInbound, RodYDirInbound, distance)

                                                Dim RodBeamByCorners As New PolyBeamByCorners(m_sRodProfile)
                                                Dim ResRod As PolyBeam = Nothing

                                                RodBeamByCorners.AddPoints = RodPoints
                                                RodBeamByCorners.BendRadius = m_dRodBendRadius
                                                RodBeamByCorners.InitialiseGeometry()

                                                If (RodBeamByCorners.Create(CreatedObjects, ResRod, "Typical_Lacing", ResSupportCounter)) Then

                                                    '*******************************************
                                                    ' calculate WallMount orientation at rod
                                                    Dim WallMountObject As New CreateWallMount(RodPoints.Last, ptVector, Common.GetVectorInverse(RodXDirInbound, False), RodYDirInbound)
                                                    ' Any type from 3 to 499 is built as a special part
                                                    ' plus rod. The part name is the table's BlockName.
                                                    WallMountObject.WallMountType = Common.eWallMountType.eWallMount_SpecialPartPlusRod
                                                    ' An empty sConnector, from a type with no table
                                                    ' row, is passed on as it is.
                                                    WallMountObject.SpecialPartName = sConnector

                                                    Dim ResWallMount As SpecialPart = Nothing
                                                    ' Supports count on ResSupportCounter, the same
                                                    ' counter the rods use.
                                                    If (WallMountObject.Create(CreatedObjects, "Support", ResSupportCounter, ResWallMount)) Then

                                                        Common.CreateWeldAt(CreatedObjects, m_iRodWeld, m_dRodWeldSize, ResGrabRail(index), ResRod, RodPoints.First, Vector3d.kXAxis, Vector3d.kYAxis, ResWeldCounter)
                                                        Common.CreateWeldAt(CreatedObjects, m_iRodWeld, m_dRodWeldSize, ResWallMount, ResRod, RodPoints.Last, Vector3d.kXAxis, Vector3d.kYAxis, ResWeldCounter)

                                                        ' Anchor frame of the special part. CreatedXVector
                                                        ' carries the X offsets, CreatedYVector is the
                                                        ' rotation axis of the circle, and CreatedZVector is
                                                        ' the second offset axis.
                                                        Dim AnchorXDirection As Vector3d = WallMountObject.CreatedXVector
                                                        Dim AnchorLine As Vector3d = WallMountObject.CreatedYVector

                                                        Dim BracketBasePlate As Vector3d = WallMountObject.CreatedZVector

                                                        ' wallcon
                                                        Select Case (m_iHolePattern)
                                                            Case 0
                                                                ' Pattern 0 anchors at the special part origin as
                                                                ' one NX by NY grid.
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, WallMountObject.CreatedOrigin, Common.GetVectorInverse(AnchorXDirection, False), BracketBasePlate, ResAnchorCounter, Nothing)
                                                            Case 1
                                                                Dim CircOrigin As Point3d = WallMountObject.CreatedOrigin
                                                                Dim AngleOffset As Double = Common.DegreesToRadians(360.0 / m_iHolePattern_NX)
                                                                For iRad As Integer = 0 To m_iHolePattern_NX - 1
                                                                    Dim RadVector As New Vector3d(AnchorXDirection)
                                                                    RadVector = RadVector.RotateBy(iRad * AngleOffset + Common.DegreesToRadians(m_dHolePattern_Rotation), AnchorLine)
                                                                    Dim CircPoint As Point3d = Common.GetPointInDirection(CircOrigin, RadVector, m_dHolePattern_DX / 2.0)

                                                                    CreateRectAnchorsAt(CreatedObjects, ResWallMount, CircPoint, Common.GetVectorInverse(AnchorXDirection, False), BracketBasePlate, ResAnchorCounter, True)
                                                                Next

                                                            Case 2
                                                                ' Same three-anchor layout as in the plate branch,
                                                                ' measured along AnchorXDirection and
                                                                ' BracketBasePlate instead.
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, AnchorXDirection, -m_dHolePattern_DX / 2.0), BracketBasePlate, -m_dHolePattern_DY / 2.0), Common.GetVectorInverse(AnchorXDirection, False), BracketBasePlate, ResAnchorCounter, True)
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, AnchorXDirection, m_dHolePattern_DX / 2.0), BracketBasePlate, -m_dHolePattern_DY / 2.0), Common.GetVectorInverse(AnchorXDirection, False), BracketBasePlate, ResAnchorCounter, True)
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(WallMountObject.CreatedOrigin, BracketBasePlate, m_dHolePattern_DY / 2.0), Common.GetVectorInverse(AnchorXDirection, False), BracketBasePlate, ResAnchorCounter, True)

                                                            Case 3 'z
                                                                ' Diagonal offsets match plate pattern 3: (-DX/2,
                                                                ' +DY/2) and (+DX/2, -DY/2).
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, AnchorXDirection, -m_dHolePattern_DX / 2.0), BracketBasePlate, m_dHolePattern_DY / 2.0), Common.GetVectorInverse(AnchorXDirection, False), BracketBasePlate, ResAnchorCounter, True)
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, AnchorXDirection, m_dHolePattern_DX / 2.0), BracketBasePlate, -m_dHolePattern_DY / 2.0), Common.GetVectorInverse(AnchorXDirection, False), BracketBasePlate, ResAnchorCounter, True)

                                                            Case 4 '/
                                                                ' Offsets (+DX/2, +DY/2) and (-DX/2, -DY/2), as in
                                                                ' plate pattern 4.
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, AnchorXDirection, m_dHolePattern_DX / 2.0), BracketBasePlate, m_dHolePattern_DY / 2.0), Common.GetVectorInverse(AnchorXDirection, False), BracketBasePlate, ResAnchorCounter, True)
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, AnchorXDirection, -m_dHolePattern_DX / 2.0), BracketBasePlate, -m_dHolePattern_DY / 2.0), Common.GetVectorInverse(AnchorXDirection, False), BracketBasePlate, ResAnchorCounter, True)
                                                        End Select

                                                        'wallcon
                                                    End If

                                                End If

                                            ' Connector types have no rod. The connector is
                                            ' welded straight to the rail, and that is the only
                                            ' weld.
                                            Case Is >= Common.eWallMountType.eWallMount_SpecialPart

                                                If polyBeamByCorners(index).Alignment = Common.WallRail_SegementData.HR_Seg_Align_Vertical Then Continue For

                                                ' For connector types GetRodPoints builds no legs.
                                                ' ConPoints holds only the support point on the rail
                                                ' centreline, and distance comes back as half the
                                                ' rail depth.
                                                Dim ConPoints As List(Of Point3d) = _
                                                    GetRodPoints(sPointA, ptVector, polyBeamByCorners(index),
                                                                      index2 * OutSpcSpacing + m_lstdStartOffset(index),
                                                                      VerticalOffSet, RodXDirInbound, RodYDirInbound, distance)

                                                Dim ConStartPts As New Point3d(ConPoints.First)
                                                ' With IsUnderSide 1 the connector is moved back
                                                ' along RodYDirInbound by the half rail depth from
                                                ' GetRodPoints. For example H1 42.4 moves it 21.2.
                                                If (UndersideAttached = 1) Then
                                                    ConStartPts = Common.GetPointInDirection(ConStartPts, RodYDirInbound, -distance)

                                                End If

                                                ' For a negative wall offset both the rail direction
                                                ' and the side axis are reversed, so the connector
                                                ' is built facing the other side.
                                                Dim WallMountObject As New CreateWallMount(ConStartPts,
                                                                                           If(m_dOffsetFromWall < 0.0,
                                                                                              Common.GetVectorInverse(ptVector, False),
                                                                                              ptVector), If(m_dOffsetFromWall < 0.0, Common.GetVectorInverse(RodXDirInbound, False), RodXDirInbound),
                                                                                            RodYDirInbound)

                                                ' Connector mounts are built as special parts
                                                ' without a rod.
                                                WallMountObject.WallMountType = Common.eWallMountType.eWallMount_SpecialPart
                                                WallMountObject.SpecialPartName = sConnector
                                                Dim ResConnector As SpecialPart = Nothing
                                                ' Connectors count on their own ResConnectorCounter.
                                                ' The single weld that follows is placed at
                                                ' ConPoints.First, the rail point, even when the
                                                ' connector itself was moved to the underside.
                                                If (WallMountObject.Create(CreatedObjects, "WallConnector", ResConnectorCounter, ResConnector)) Then

                                                    ' weld cons and railtogether
                                                    Common.CreateWeldAt(CreatedObjects, m_iRodWeld, m_dRodWeldSize, ResGrabRail(index), ResConnector, ConPoints.First, Vector3d.kXAxis, Vector3d.kYAxis, ResWeldCounter)

                                                    Dim AnchorXDirection As Vector3d = Nothing
                                                    ' A non-zero offset uses CreatedXVector. At zero
                                                    ' offset the sign of RodConnectionHeight decides.
                                                    ' When both are zero no case matches and the vector
                                                    ' stays Nothing.
                                                    Select Case (m_dOffsetFromWall)
                                                        ' Positive and negative offsets take the same
                                                        ' vector, because CreateWallMount already received
                                                        ' reversed axes for a negative offset.
                                                        Case Is > 0.0
                                                            AnchorXDirection = WallMountObject.CreatedXVector
                                                        Case Is < 0.0
                                                            AnchorXDirection = WallMountObject.CreatedXVector
                                                        ' Reached when the offset is zero after the table
                                                        ' replacement above, for example with a
                                                        ' BlockOffsetToWall of 0. The sign of the height
                                                        ' then decides the direction.
                                                        Case 0.0
                                                            Select Case (m_dRodConnectionHeight)
                                                                Case Is > 0.0
                                                                    AnchorXDirection = WallMountObject.CreatedXVector
                                                                Case Is < 0.0
                                                                    AnchorXDirection = Common.GetVectorInverse(WallMountObject.CreatedXVector, False)
                                                            End Select

                                                    End Select



                                                    ' CreatedYVector is the rotation axis of the circle
                                                    ' pattern. CreatedZVector is the second offset axis
                                                    ' of every pattern here.
                                                    Dim AnchorLine As Vector3d = WallMountObject.CreatedYVector
                                                    Dim BracketBasePlate As Vector3d = WallMountObject.CreatedZVector
                                                    ' Base point = origin + BracketXOffset along the
                                                    ' anchor direction - BracketYOffset along
                                                    ' CreatedZVector + OffsetFromWall along
                                                    ' ±CreatedYVector. The axis is reversed for a
                                                    ' negative offset, so the point always moves
                                                    ' |OffsetFromWall| along CreatedYVector. For example
                                                    ' -85 moves it +85.
                                                    Dim BracketBasePoint As Point3d = Common.GetPointInDirection(Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, AnchorXDirection, BracketXOffset), WallMountObject.CreatedZVector, -BracketYOffset),
                                                                                                          If(m_dOffsetFromWall < 0.0, Common.GetVectorInverse(WallMountObject.CreatedYVector, False),
                                                                                                             WallMountObject.CreatedYVector), m_dOffsetFromWall)

                                                    ' wallcon
                                                    Select Case (m_iHolePattern)
                                                        Case 0
                                                            ' Pattern 0 here passes AnchorXDirection as it is.
                                                            ' Both rod branches pass the inverse of their X
                                                            ' direction instead.
                                                            CreateRectAnchorsAt(CreatedObjects, ResConnector, BracketBasePoint, AnchorXDirection, BracketBasePlate, ResAnchorCounter, Nothing)
                                                        Case 1
                                                            ' Unlike the 3 to 499 branch, the bolt Y direction
                                                            ' for the circle is the reversed base-plate
                                                            ' direction.
                                                            Dim BoltYDirection As Vector3d = Common.GetVectorInverse(BracketBasePlate, False)
                                                            Dim CircOrigin As Point3d = BracketBasePoint
                                                            ' The angular steps are the same as in the rod
                                                            ' branches, but the circle is centred on
                                                            ' BracketBasePoint instead of the mount origin.
                                                            Dim AngleOffset As Double = Common.DegreesToRadians(360.0 / m_iHolePattern_NX)
                                                            For iRad As Integer = 0 To m_iHolePattern_NX - 1
                                                                Dim RadVector As New Vector3d(AnchorXDirection)
                                                                RadVector = RadVector.RotateBy(iRad * AngleOffset + Common.DegreesToRadians(m_dHolePattern_Rotation), AnchorLine)
                                                                Dim CircPoint As Point3d = Common.GetPointInDirection(CircOrigin, RadVector, m_dHolePattern_DX / 2.0)

                                                                CreateRectAnchorsAt(CreatedObjects, ResConnector, CircPoint, Common.GetVectorInverse(AnchorXDirection, False), BoltYDirection, ResAnchorCounter, True)
                                                            Next
                                                        Case 2
                                                            ' In this branch pattern 2 puts the pair at +DY/2
                                                            ' and the single anchor at -DY/2, and passes the
                                                            ' anchor direction without reversing it.
                                                            CreateRectAnchorsAt(CreatedObjects, ResConnector, Common.GetPointInDirection(Common.GetPointInDirection(BracketBasePoint, AnchorXDirection, m_dHolePattern_DX / 2.0), BracketBasePlate, m_dHolePattern_DY / 2.0), AnchorXDirection, BracketBasePlate, ResAnchorCounter, True)
                                                            CreateRectAnchorsAt(CreatedObjects, ResConnector, Common.GetPointInDirection(Common.GetPointInDirection(BracketBasePoint, AnchorXDirection, -m_dHolePattern_DX / 2.0), BracketBasePlate, m_dHolePattern_DY / 2.0), AnchorXDirection, BracketBasePlate, ResAnchorCounter, True)
                                                            CreateRectAnchorsAt(CreatedObjects, ResConnector, Common.GetPointInDirection(BracketBasePoint, BracketBasePlate, -m_dHolePattern_DY / 2.0), AnchorXDirection, BracketBasePlate, ResAnchorCounter, True)

                                                        Case 3 'z
                                                            ' Connector pattern 3 uses (+DX/2, +DY/2) and
                                                            ' (-DX/2, -DY/2), the offsets the other branches use
                                                            ' for pattern 4. With DX 70 and DY 100 that is (35,
                                                            ' 50) and (-35, -50).
                                                            CreateRectAnchorsAt(CreatedObjects, ResConnector, Common.GetPointInDirection(Common.GetPointInDirection(BracketBasePoint, AnchorXDirection, m_dHolePattern_DX / 2.0), BracketBasePlate, m_dHolePattern_DY / 2.0), AnchorXDirection, BracketBasePlate, ResAnchorCounter, True)
                                                            CreateRectAnchorsAt(CreatedObjects, ResConnector, Common.GetPointInDirection(Common.GetPointInDirection(BracketBasePoint, AnchorXDirection, -m_dHolePattern_DX / 2.0), BracketBasePlate, -m_dHolePattern_DY / 2.0), AnchorXDirection, BracketBasePlate, ResAnchorCounter, True)

                                                        Case 4 '/
                                                            ' Connector pattern 4 uses (-DX/2, +DY/2) and
                                                            ' (+DX/2, -DY/2), the offsets the other branches use
                                                            ' for pattern 3.
                                                            CreateRectAnchorsAt(CreatedObjects, ResConnector, Common.GetPointInDirection(Common.GetPointInDirection(BracketBasePoint, AnchorXDirection, -m_dHolePattern_DX / 2.0), BracketBasePlate, m_dHolePattern_DY / 2.0), AnchorXDirection, BracketBasePlate, ResAnchorCounter, True)
                                                            CreateRectAnchorsAt(CreatedObjects, ResConnector, Common.GetPointInDirection(Common.GetPointInDirection(BracketBasePoint, AnchorXDirection, m_dHolePattern_DX / 2.0), BracketBasePlate, -m_dHolePattern_DY / 2.0), AnchorXDirection, BracketBasePlate, ResAnchorCounter, True)
                                                    End Select

                                                    'wallcon

                                                End If

                                        End Select
                                    Next
                                Next


                            End If

                        ' Single-rail mode builds one PolyBeam for the whole path. The support
                        ' steps below follow mode 0, except that welds reference RailPBeam and
                        ' RodPoints is shared across iterations.
                        Case 1 '-----------------------------------------------------

                            Dim RailPBeam As PolyBeam = Nothing
                            ' The single-beam overload takes no weld settings. Rods are welded
                            ' to RailPBeam afterwards.
                            If polyBeamByCorners.Create(CreatedObjects, RailPBeam, "grabrail", 1) Then

                                For index As Integer = 0 To polyBeamByCorners.PointsOffset.Count - 2
                                    Dim sPointA As Point3d = polyBeamByCorners.PointsOffset(index)
                                    Dim ptVector As Vector3d = polyBeamByCorners.PointsOffset(index + 1).Subtract(sPointA)

                                    Dim OutSpcSpacing As Double = 0.0
                                    Dim OutSpcCount As Integer = 0

                                    Dim distance As Double = 0.0
                                    ' Same spacing call as in mode 0, with the segment start taken
                                    ' directly from PointsOffset.
                                    Common.GetWallPlateSpacingCount(polyBeamByCorners.PointsOffset(index), polyBeamByCorners.PointsOffset(index + 1), m_lstdStartOffset(index), m_lstdEndOffset(index), m_lstdMaxSpacing(index), OutSpcSpacing, OutSpcCount)

                                    ' Declared outside the loop and reassigned for every
                                    ' support position.
                                    Dim RodPoints As List(Of Point3d) = Nothing
                                    For index2 As Integer = 0 To OutSpcCount - 1
                                        Dim RodXDirInbound As Vector3d = Nothing
                                        Dim RodYDirInbound As Vector3d = Nothing

                                        Select Case m_iWallPlateType
                                            Case Is < 3

                                                If polyBeamByCorners(index).Alignment = Common.WallRail_SegementData.HR_Seg_Align_Vertical Then Continue For

                                                RodPoints = GetRodPoints(sPointA, ptVector, polyBeamByCorners(index),
                                                                          index2 * OutSpcSpacing + m_lstdStartOffset(index),
                                                                          m_dWallPlateThickness, RodXDirInbound, RodYDirInbound, distance)

                                                Dim RodBeamByCorners As New PolyBeamByCorners(m_sRodProfile)
                                                Dim ResRod As PolyBeam = Nothing

                                                RodBeamByCorners.AddPoints = RodPoints
                                                RodBeamByCorners.BendRadius = m_dRodBendRadius
                                                RodBeamByCorners.InitialiseGeometry()

                                                If (RodBeamByCorners.Create(CreatedObjects, ResRod, "Typical_Lacing", ResSupportCounter)) Then

                                                    ' calculate plate orientation at rod
                                                    Dim WallMountObject As New CreateWallMount(RodPoints.Last, ptVector, RodXDirInbound.Negate, RodYDirInbound)
                                                    WallMountObject.WallMountType = m_iWallPlateType

                                                    WallMountObject.PlatePlane = New Plane(Common.GetPointInDirection(RodPoints.Last, RodYDirInbound, m_dOffsetFromWall - m_dWallPlate_Offset_Z), RodXDirInbound.Negate)    'where the Wall Plate is located, Param = Center Location and Normal of Plate 
                                                    WallMountObject.PlateDetails(m_dWallPlateThickness, m_dWallPlate_Length_X, m_dWallPlate_Width_Y, m_dWallPlate_Offset_X, m_dWallPlate_Offset_Y, m_dWallPlate_Offset_Z)

                                                    Dim ResWallMount As Plate = Nothing
                                                    If (WallMountObject.Create(CreatedObjects, "Plate", ResSupportCounter, ResWallMount, m_iCornerPrep, m_dCornerPrepValue)) Then

                                                        ' Rods weld to the single RailPBeam here, not to a
                                                        ' per-segment member.
                                                        Common.CreateWeldAt(CreatedObjects, m_iRodWeld, m_dRodWeldSize, RailPBeam, ResRod, RodPoints.First, Vector3d.kXAxis, Vector3d.kYAxis, ResWeldCounter)
                                                        Common.CreateWeldAt(CreatedObjects, m_iRodWeld, m_dRodWeldSize, ResWallMount, ResRod, RodPoints.Last, Vector3d.kXAxis, Vector3d.kYAxis, ResWeldCounter)

                                                        ' wall plate
                                                        Dim PlateXDirection As Vector3d = Common.GetVectorInverse(WallMountObject.CreatedXVector, False)
                                                        Dim PlateZDirection As Vector3d = WallMountObject.CreatedYVector
                                                        Dim PlateYDirection As Vector3d = WallMountObject.CreatedZVector
                                                        ' wallcon
                                                        Select Case (m_iHolePattern)
                                                            Case 0
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, WallMountObject.CreatedOrigin, Common.GetVectorInverse(PlateXDirection, False), PlateZDirection, ResAnchorCounter, Nothing)
                                                            Case 1
                                                                Dim CircOrigin As Point3d = WallMountObject.CreatedOrigin
                                                                Dim AngleOffset As Double = Common.DegreesToRadians(360.0 / m_iHolePattern_NX)
                                                                For iRad As Integer = 0 To m_iHolePattern_NX - 1
                                                                    Dim RadVector As New Vector3d(PlateXDirection)
                                                                    RadVector = RadVector.RotateBy(iRad * AngleOffset + Common.DegreesToRadians(m_dHolePattern_Rotation), PlateYDirection)
                                                                    Dim CircPoint As Point3d = Common.GetPointInDirection(CircOrigin, RadVector, m_dHolePattern_DX / 2.0)

                                                                    CreateRectAnchorsAt(CreatedObjects, ResWallMount, CircPoint, Common.GetVectorInverse(PlateXDirection, False), PlateZDirection, ResAnchorCounter, True)
                                                                Next

                                                            Case 2
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, PlateXDirection, -m_dHolePattern_DX / 2.0), PlateZDirection, -m_dHolePattern_DY / 2.0), Common.GetVectorInverse(PlateXDirection, False), PlateZDirection, ResAnchorCounter, True)
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, PlateXDirection, m_dHolePattern_DX / 2.0), PlateZDirection, -m_dHolePattern_DY / 2.0), Common.GetVectorInverse(PlateXDirection, False), PlateZDirection, ResAnchorCounter, True)
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(WallMountObject.CreatedOrigin, PlateZDirection, m_dHolePattern_DY / 2.0), Common.GetVectorInverse(PlateXDirection, False), PlateZDirection, ResAnchorCounter, True)

                                                            Case 3 'z
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, PlateXDirection, -m_dHolePattern_DX / 2.0), PlateZDirection, m_dHolePattern_DY / 2.0), Common.GetVectorInverse(PlateXDirection, False), PlateZDirection, ResAnchorCounter, True)
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, PlateXDirection, m_dHolePattern_DX / 2.0), PlateZDirection, -m_dHolePattern_DY / 2.0), Common.GetVectorInverse(PlateXDirection, False), PlateZDirection, ResAnchorCounter, True)

                                                            Case 4 '/
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, PlateXDirection, m_dHolePattern_DX / 2.0), PlateZDirection, m_dHolePattern_DY / 2.0), Common.GetVectorInverse(PlateXDirection, False), PlateZDirection, ResAnchorCounter, True)
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, PlateXDirection, -m_dHolePattern_DX / 2.0), PlateZDirection, -m_dHolePattern_DY / 2.0), Common.GetVectorInverse(PlateXDirection, False), PlateZDirection, ResAnchorCounter, True)
                                                        End Select
                                                    End If


                                                End If

                                            Case 3 To 499

                                                If polyBeamByCorners(index).Alignment = Common.WallRail_SegementData.HR_Seg_Align_Vertical Then Continue For
                                                RodPoints = GetRodPoints(sPointA, ptVector, polyBeamByCorners(index),
                                                                         index2 * OutSpcSpacing + m_lstdStartOffset(index),
                                                                         VerticalOffSet, RodXDirInbound, RodYDirInbound, distance)

                                                Dim RodBeamByCorners As New PolyBeamByCorners(m_sRodProfile)
                                                Dim ResRod As PolyBeam = Nothing

                                                RodBeamByCorners.AddPoints = RodPoints
                                                RodBeamByCorners.BendRadius = m_dRodBendRadius
                                                RodBeamByCorners.InitialiseGeometry()

                                                If (RodBeamByCorners.Create(CreatedObjects, ResRod, "Typical_Lacing", ResSupportCounter)) Then

                                                    '*******************************************
                                                    ' calculate WallMount orientation at rod
                                                    Dim WallMountObject As New CreateWallMount(RodPoints.Last, ptVector, Common.GetVectorInverse(RodXDirInbound, False), RodYDirInbound)

                                                    WallMountObject.WallMountType = Common.eWallMountType.eWallMount_SpecialPartPlusRod
                                                    WallMountObject.SpecialPartName = sConnector

                                                    Dim ResWallMount As SpecialPart = Nothing
                                                    If (WallMountObject.Create(CreatedObjects, "Support", ResSupportCounter, ResWallMount)) Then

                                                        ' The rail weld again goes to RailPBeam.
                                                        Common.CreateWeldAt(CreatedObjects, m_iRodWeld, m_dRodWeldSize, RailPBeam, ResRod, RodPoints.First, Vector3d.kXAxis, Vector3d.kYAxis, ResWeldCounter)
                                                        Common.CreateWeldAt(CreatedObjects, m_iRodWeld, m_dRodWeldSize, ResWallMount, ResRod, RodPoints.Last, Vector3d.kXAxis, Vector3d.kYAxis, ResWeldCounter)

                                                        Dim AnchorXDirection As Vector3d = WallMountObject.CreatedXVector
                                                        Dim AnchorLine As Vector3d = WallMountObject.CreatedYVector

                                                        Dim BracketBasePlate As Vector3d = WallMountObject.CreatedZVector
                                                        ' wallcon
                                                        Select Case (m_iHolePattern)
                                                            Case 0
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, WallMountObject.CreatedOrigin, Common.GetVectorInverse(AnchorXDirection, False), BracketBasePlate, ResAnchorCounter, Nothing)
                                                            Case 1
                                                                Dim CircOrigin As Point3d = WallMountObject.CreatedOrigin
                                                                Dim AngleOffset As Double = Common.DegreesToRadians(360.0 / m_iHolePattern_NX)
                                                                For iRad As Integer = 0 To m_iHolePattern_NX - 1
                                                                    Dim RadVector As New Vector3d(AnchorXDirection)
                                                                    RadVector = RadVector.RotateBy(iRad * AngleOffset + Common.DegreesToRadians(m_dHolePattern_Rotation), AnchorLine)
                                                                    Dim CircPoint As Point3d = Common.GetPointInDirection(CircOrigin, RadVector, m_dHolePattern_DX / 2.0)

                                                                    CreateRectAnchorsAt(CreatedObjects, ResWallMount, CircPoint, Common.GetVectorInverse(AnchorXDirection, False), BracketBasePlate, ResAnchorCounter, True)
                                                                Next

                                                            Case 2
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, AnchorXDirection, -m_dHolePattern_DX / 2.0), BracketBasePlate, -m_dHolePattern_DY / 2.0), Common.GetVectorInverse(AnchorXDirection, False), BracketBasePlate, ResAnchorCounter, True)
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, AnchorXDirection, m_dHolePattern_DX / 2.0), BracketBasePlate, -m_dHolePattern_DY / 2.0), Common.GetVectorInverse(AnchorXDirection, False), BracketBasePlate, ResAnchorCounter, True)
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(WallMountObject.CreatedOrigin, BracketBasePlate, m_dHolePattern_DY / 2.0), Common.GetVectorInverse(AnchorXDirection, False), BracketBasePlate, ResAnchorCounter, True)

                                                            Case 3 'z
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, AnchorXDirection, -m_dHolePattern_DX / 2.0), BracketBasePlate, m_dHolePattern_DY / 2.0), Common.GetVectorInverse(AnchorXDirection, False), BracketBasePlate, ResAnchorCounter, True)
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, AnchorXDirection, m_dHolePattern_DX / 2.0), BracketBasePlate, -m_dHolePattern_DY / 2.0), Common.GetVectorInverse(AnchorXDirection, False), BracketBasePlate, ResAnchorCounter, True)

                                                            Case 4 '/
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, AnchorXDirection, m_dHolePattern_DX / 2.0), BracketBasePlate, m_dHolePattern_DY / 2.0), Common.GetVectorInverse(AnchorXDirection, False), BracketBasePlate, ResAnchorCounter, True)
                                                                CreateRectAnchorsAt(CreatedObjects, ResWallMount, Common.GetPointInDirection(Common.GetPointInDirection(WallMountObject.CreatedOrigin, AnchorXDirection, -m_dHolePattern_DX / 2.0), BracketBasePlate, -m_dHolePattern_DY / 2.0), Common.GetVectorInverse(AnchorXDirection, False), BracketBasePlate, ResAnchorCounter, True)
                                                        End Select

                                                        'wallcon

                                                    End If
                                                End If
                                            Case Is >= Common.eWallMountType.eWallMount_SpecialPart
                                                If polyBeamByCorners(index).Alignment = Common.WallRail_SegementData.HR_Seg_Align_Vertical Then Continue For

                                                Dim ConPoints As List(Of Point3d) = _
                                                    GetRodPoints(sPointA, ptVector, polyBeamByCorners(index),
                                                                      index2 * OutSpcSpacing + m_lstdStartOffset(index),
                                                                      VerticalOffSet, RodXDirInbound, RodYDirInbound, distance)

                                                Dim ConStartPts As New Point3d(ConPoints.First)
                                                If (UndersideAttached = 1) Then
                                                    ConStartPts = Common.GetPointInDirection(ConStartPts, RodYDirInbound, -distance)

                                                End If

                                                Dim WallMountObject As New CreateWallMount(ConStartPts,
                                                                                           If(m_dOffsetFromWall < 0.0,
                                                                                              Common.GetVectorInverse(ptVector, False),
                                                                                              ptVector), If(m_dOffsetFromWall < 0.0, Common.GetVectorInverse(RodXDirInbound, False), RodXDirInbound),
                                                                                            RodYDirInbound)
                                                WallMountObject.WallMountType = Common.eWallMountType.eWallMount_SpecialPart
                                                WallMountObject.SpecialPartName = sConnector

                                                Dim ResConnector As SpecialPart = Nothing
                                                If (WallMountObject.Create(CreatedObjects, "WallConnector", ResConnectorCounter, ResConnector)) Then
                                                    ' The connector's only weld joins it to RailPBeam at
                                                    ' the unshifted rail point.
                                                    Common.CreateWeldAt(CreatedObjects, m_iRodWeld, m_dRodWeldSize, RailPBeam, ResConnector, ConPoints.First, Vector3d.kXAxis, Vector3d.kYAxis, ResWeldCounter)

                                                    Dim AnchorXDirection As Vector3d = Nothing
                                                    Dim AnchorLine As Vector3d = Nothing
                                                    Dim BracketBasePlate As Vector3d = Nothing

                                                    Dim BracketBasePoint As Point3d
                                                    ' Same direction choice as in mode 0: positive and
                                                    ' negative offsets share CreatedXVector.
                                                    Select Case (m_dOffsetFromWall)
                                                        Case Is > 0.0
                                                            AnchorXDirection = WallMountObject.CreatedXVector
                                                        Case Is < 0.0
                                                            AnchorXDirection = WallMountObject.CreatedXVector
                                                        Case 0
                                                            Select Case (m_dRodConnectionHeight)
                                                                Case Is > 0.0
                                                                    AnchorXDirection = WallMountObject.CreatedXVector
                                                                Case Is < 0.0
                                                                    AnchorXDirection = Common.GetVectorInverse(WallMountObject.CreatedXVector, False)
                                                            End Select

                                                    End Select
                                                    AnchorLine = WallMountObject.CreatedYVector
                                                    BracketBasePlate = WallMountObject.CreatedZVector

                                                    BracketBasePoint = Common.GetPointInDirection(Common.GetPointInDirection(
                                                                                Common.GetPointInDirection(WallMountObject.CreatedOrigin, AnchorXDirection, BracketXOffset),
                                                                                WallMountObject.CreatedZVector, -BracketYOffset),
                                                                            If(m_dOffsetFromWall < 0.0, Common.GetVectorInverse(WallMountObject.CreatedYVector, False), WallMountObject.CreatedYVector), m_dOffsetFromWall)

                                                    ' wallcon
                                                    Select Case (m_iHolePattern)
                                                        Case 0
                                                            CreateRectAnchorsAt(CreatedObjects, ResConnector, BracketBasePoint, AnchorXDirection, BracketBasePlate, ResAnchorCounter, Nothing)
                                                        Case 1
                                                            Dim BoltYDirection As Vector3d = Common.GetVectorInverse(BracketBasePlate, False)
                                                            Dim CircOrigin As Point3d = BracketBasePoint
                                                            Dim AngleOffset As Double = Common.DegreesToRadians(360.0 / m_iHolePattern_NX)
                                                            For iRad As Integer = 0 To m_iHolePattern_NX - 1
                                                                Dim RadVector As New Vector3d(AnchorXDirection)
                                                                RadVector = RadVector.RotateBy(iRad * AngleOffset + Common.DegreesToRadians(m_dHolePattern_Rotation), AnchorLine)
                                                                Dim CircPoint As Point3d = Common.GetPointInDirection(CircOrigin, RadVector, m_dHolePattern_DX / 2.0)

                                                                CreateRectAnchorsAt(CreatedObjects, ResConnector, CircPoint, Common.GetVectorInverse(AnchorXDirection, False), BoltYDirection, ResAnchorCounter, True)
                                                            Next
                                                        Case 2
                                                            CreateRectAnchorsAt(CreatedObjects, ResConnector, Common.GetPointInDirection(Common.GetPointInDirection(BracketBasePoint, AnchorXDirection, m_dHolePattern_DX / 2.0), BracketBasePlate, m_dHolePattern_DY / 2.0), AnchorXDirection, BracketBasePlate, ResAnchorCounter, True)
                                                            CreateRectAnchorsAt(CreatedObjects, ResConnector, Common.GetPointInDirection(Common.GetPointInDirection(BracketBasePoint, AnchorXDirection, -m_dHolePattern_DX / 2.0), BracketBasePlate, m_dHolePattern_DY / 2.0), AnchorXDirection, BracketBasePlate, ResAnchorCounter, True)
                                                            CreateRectAnchorsAt(CreatedObjects, ResConnector, Common.GetPointInDirection(BracketBasePoint, BracketBasePlate, -m_dHolePattern_DY / 2.0), AnchorXDirection, BracketBasePlate, ResAnchorCounter, True)

                                                        Case 3 'z
                                                            CreateRectAnchorsAt(CreatedObjects, ResConnector, Common.GetPointInDirection(Common.GetPointInDirection(BracketBasePoint, AnchorXDirection, m_dHolePattern_DX / 2.0), BracketBasePlate, m_dHolePattern_DY / 2.0), AnchorXDirection, BracketBasePlate, ResAnchorCounter, True)
                                                            CreateRectAnchorsAt(CreatedObjects, ResConnector, Common.GetPointInDirection(Common.GetPointInDirection(BracketBasePoint, AnchorXDirection, -m_dHolePattern_DX / 2.0), BracketBasePlate, -m_dHolePattern_DY / 2.0), AnchorXDirection, BracketBasePlate, ResAnchorCounter, True)

                                                        Case 4 '/
                                                            CreateRectAnchorsAt(CreatedObjects, ResConnector, Common.GetPointInDirection(Common.GetPointInDirection(BracketBasePoint, AnchorXDirection, -m_dHolePattern_DX / 2.0), BracketBasePlate, m_dHolePattern_DY / 2.0), AnchorXDirection, BracketBasePlate, ResAnchorCounter, True)
                                                            CreateRectAnchorsAt(CreatedObjects, ResConnector, Common.GetPointInDirection(Common.GetPointInDirection(BracketBasePoint, AnchorXDirection, m_dHolePattern_DX / 2.0), BracketBasePlate, -m_dHolePattern_DY / 2.0), AnchorXDirection, BracketBasePlate, ResAnchorCounter, True)
                                                    End Select
                                                    'wallcon

                                                End If
                                        End Select
                                    Next

                                Next
                            End If
                    End Select
                End If

            End If

        Catch ex As Exception
            ' A failure at any support stops construction of every later support and segment; only
            ' the message is reported.
            DebugUtilities.PrintMessage(ex.Message, True)
        End Try

        ' Runs after the Try block, so objects collected before an exception are still handed
        ' to the joint.
        given.SetCreatedObjects(CreatedObjects, True)
    End Sub

    ''' <summary>
    ''' Defaults are read from the same table under the unqualified name RULE_WallRail.
    ''' </summary>
    Public Function GetTableName() As String Implements IRule.GetTableName
        Return "AstorRules.RULE_WallRail"
    End Function

    ''' <summary>
    ''' Query and CreateObjects both open the joint through this id.
    ''' </summary>
    Public Property JointId As ObjectId
        Get
            Return mJointID
        End Get
        Set(value As ObjectId)
            mJointID = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the RULE_WallRail row whose Comment is 'Default', but only when both of its
    ''' profiles exist in the library. Otherwise every setting is overwritten with the values
    ''' below.
    ''' </summary>
    Private Sub loadDefaultValues()
        ' Stays False unless the Default row exists and its profiles pass CheckLibEntry. False
        ' triggers the full fallback block below.
        Dim DefaultLoaded As Boolean = False
        If (AstorRules.Instance.TableExist("RULE_WallRail")) Then
            ' DataTable.Select filter on the Comment column. Only the first matching row is used.
            Dim DefRows As DataRow() = AstorRules.Instance.ReadTable("RULE_WallRail").Select("Comment = 'Default'")
            If (DefRows.Length > 0) Then
                ' Row values are assigned straight from the DataRow objects, which relies on
                ' implicit conversion to each field's type.
                m_sRailProfile = DefRows(0)("RailProfile")
                m_dStandardBendRadius = DefRows(0)("StandardBendRadius")
                m_iAsPolyBeam = DefRows(0)("AsPolyBeam")
                m_sRodProfile = DefRows(0)("RodProfile")
                m_iRodWeld = DefRows(0)("RodWeld")
                m_dRodWeldSize = DefRows(0)("RodWeldSize")
                m_dOffsetFromWall = DefRows(0)("OffsetFromWall")
                m_dRodConnectionHeight = DefRows(0)("RodConnectionHeight")
                m_dRodBendRadius = DefRows(0)("RodBendRadius")
                m_iConPerpToRail = DefRows(0)("ConPerpToRail")
                ' The table's number becomes the plate type, and with it the branch that
                ' CreateObjects takes.
                m_iWallPlateType = DefRows(0)("WallPlateType")
                m_dWallPlateThickness = DefRows(0)("WallPlateThickness")
                m_dWallPlate_Width_Y = DefRows(0)("WallPlate_Width_Y")
                m_dWallPlate_Length_X = DefRows(0)("WallPlate_Length_X")
                m_dWallPlate_Offset_X = DefRows(0)("WallPlate_Offset_X")
                m_dWallPlate_Offset_Y = DefRows(0)("WallPlate_Offset_Y")
                m_dWallPlate_Offset_Z = DefRows(0)("WallPlate_Offset_Z")
                m_iCornerPrep = DefRows(0)("CornerPrep")
                m_dCornerPrepValue = DefRows(0)("CornerPrepValue")

                sAnchorType = DefRows(0)("AnchorType")
                sAnchorGrade = DefRows(0)("AnchorGrade")
                sAnchorAss = DefRows(0)("AnchorAss")
                dAnchorDia = DefRows(0)("AnchorDia")
                dAnchorLength = DefRows(0)("AnchorLength")

                m_iHolePattern = DefRows(0)("HolePattern")
                m_dHolePattern_DX = DefRows(0)("HolePatternDX")
                m_dHolePattern_DY = DefRows(0)("HolePatternDY")
                m_iHolePattern_NX = DefRows(0)("HolePatternNX")
                m_iHolePattern_NY = DefRows(0)("HolePatternNY")
                m_dHolePattern_Rotation = DefRows(0)("HolePattern_Rotation")

                ' Only the Seg_0_ columns are read. Every segment starts with the same spacing
                ' and offsets.
                Dim dDefaultMaxValue As Double = DefRows(0)("Seg_0_MaxSpacing")
                Dim dDefaultStartValue As Double = DefRows(0)("Seg_0_StartOffset")
                Dim dDefaultEndValue As Double = DefRows(0)("Seg_0_EndOffset")

                ' Runs after the profile fields are taken from the row, because CheckLibEntry
                ' tests those fields. If the check fails, the row's values stay assigned until the
                ' fallback block overwrites them.
                If CheckLibEntry() Then
                    ' This adds m_iUserPointCount entries, one more than the number of segments
                    ' that Save, Load and CreateObjects use.
                    For i As Integer = 0 To m_iUserPointCount - 1
                        m_lstdMaxSpacing.Add(dDefaultMaxValue)
                        m_lstdStartOffset.Add(dDefaultStartValue)
                        m_lstdEndOffset.Add(dDefaultEndValue)
                        m_lstiVerticalAlign.Add(1)
                    Next
                    DebugUtilities.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190024), True)
                    DefaultLoaded = True
                Else
                    DebugUtilities.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(197035), True)
                    DefaultLoaded = False
                End If
            End If
        End If
        ' Reached when the table is missing, has no Default row, or names a profile that the
        ' library lacks.
        If DefaultLoaded = False Then
            ' Default Load from sub -> Values arbitrary defined by the sub
            m_sRailProfile = "AS-NZS CHS - CF C350_L0#@§@#CHS 42.4x2.0"
            m_dStandardBendRadius = 200.0
            ' The fallback builds the rail as one PolyBeam, which is mode 1 of CreateObjects.
            m_iAsPolyBeam = 1
            m_sRodProfile = "NZS_Round#@§@#RMS10"
            m_iRodWeld = 3
            m_dRodWeldSize = 3.0
            ' With offset 200 and height 150 both non-zero, GetRodPoints takes its three-point
            ' branch. It makes a 150 height leg, then an outward leg of 200 - 0 - 10 = 190, given
            ' the plate thickness 10 and a Z offset of 0.
            m_dOffsetFromWall = 200.0
            m_dRodConnectionHeight = 150.0
            m_dRodBendRadius = 50.0

            m_iConPerpToRail = 0 '0 as specialpart, rod is bend to wallplate 1 it is normal to rail
            m_iWallPlateType = Common.eWallMountType.eWallMount_Rectangular '0 rectangular plate, 1 circular plate, 2 triangular plate
            m_dWallPlateThickness = 10.0
            m_dWallPlate_Width_Y = 150.0
            m_dWallPlate_Length_X = 110.0
            m_dWallPlate_Offset_X = 0.0
            m_dWallPlate_Offset_Y = 0.0
            m_dWallPlate_Offset_Z = 0.0
            m_iCornerPrep = 3
            m_dCornerPrepValue = 10.0

            ' Pattern 0 with NX 2, NY 2, DX 70 and DY 100 gives each plate one AnchorPattern with
            ' Nx 2, Ny 2, Dx 70 and Dy 100.
            m_iHolePattern = 0
            m_dHolePattern_DX = 70.0
            m_dHolePattern_DY = 100.0
            m_iHolePattern_NX = 2
            m_iHolePattern_NY = 2
            m_dHolePattern_Rotation = 0.0

            ' The five anchor fields are passed so that GetAnchorDefaults can fill them from
            ' the settings key.
            Dim KeyGet As Integer = AstorSettings.Instance.GetDefaultInt("C407_AnchorDefaultKey")
            AstorSettings.Instance.GetAnchorDefaults(KeyGet, sAnchorType, sAnchorAss, sAnchorGrade, dAnchorDia, dAnchorLength)

            ' Entries are appended, not assigned, so the lists are expected to be empty when Query
            ' calls this on a fresh instance. Each entry starts with spacing 2000 and 300 clear at
            ' each end.
            For i As Integer = 0 To m_iUserPointCount - 1
                m_lstdMaxSpacing.Add(2000.0)
                m_lstdStartOffset.Add(300.0)
                m_lstdEndOffset.Add(300.0)
                m_lstiVerticalAlign.Add(1)
            Next
            DebugUtilities.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190025), True)
        End If
    End Sub

    ''' <summary>
    ''' True only when both the rail and the rod profile names resolve to a profile type with a
    ''' non-empty RunName.
    ''' </summary>
    Private Function CheckLibEntry() As Boolean
        Dim Result As Boolean = False
        If ((Not ProfilesManager.GetProfileType(New ProfileName(m_sRailProfile)).RunName = "") AndAlso
            (Not ProfilesManager.GetProfileType(New ProfileName(m_sRodProfile)).RunName = "")) Then
            Result = True
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Returns PossibleVector or its inverse, decided by the signs. With a positive offset it
    ''' is kept only for a positive height. With a negative or zero offset it is inverted only
    ''' for a positive height. ReverseIt flips the result.
    ''' </summary>
    Private Function GetInsertVector(PossibleVector As Vector3d, Optional ReverseIt As Boolean = False) As Vector3d
        Dim ResVector As Vector3d = Nothing
        ' The offset sign is checked first, then the height sign. For example, offset 200 with
        ' height 150 keeps the vector, offset 200 with height -150 or 0 inverts it, and offset
        ' -200 with height 150 inverts it.
        Select Case m_dOffsetFromWall
            Case Is > 0.0
                Select Case (m_dRodConnectionHeight)
                    Case Is > 0.0
                        ResVector = PossibleVector
                    Case Is < 0.0
                        ResVector = Common.GetVectorInverse(PossibleVector, False)
                    Case Else
                        ResVector = Common.GetVectorInverse(PossibleVector, False)
                End Select

            Case Is < 0.0
                Select Case (m_dRodConnectionHeight)
                    Case Is > 0.0
                        ResVector = Common.GetVectorInverse(PossibleVector, False)
                    Case Is < 0.0
                        ResVector = PossibleVector
                    Case Else
                        ResVector = PossibleVector
                End Select

            ' Case 0 compares the Double with the integer 0. A zero offset behaves like a negative
            ' one for every height.
            Case 0
                Select Case (m_dRodConnectionHeight)
                    Case Is > 0.0
                        ResVector = Common.GetVectorInverse(PossibleVector, False)
                    Case Is < 0.0
                        ResVector = PossibleVector
                    Case Else
                        ResVector = PossibleVector
                End Select
        End Select
        If ReverseIt = False Then
            Return ResVector
        Else
            Return Common.GetVectorInverse(ResVector, False)
        End If
    End Function

    ''' <summary>
    ''' Creates one anchor pattern from the anchor fields and connects it to WallBracket.
    ''' AnchorNo is passed on by reference, so successive calls share one counter.
    ''' </summary>
    Private Sub CreateRectAnchorsAt(ByRef CreatedEntityCollection As List(Of CreatedObjectInformation), WallBracket As FilerObject, _
                                    InsertOrigin As Point3d, XVec As Vector3d, YVec As Vector3d, ByRef AnchorNo As Integer, _
                                    Optional CreateSingleBolt As Boolean = False)

        'AnchorPattern (pt3dOrigin, vecVecX, vecVecY, intNumberX, intNumberY, intBoundedSide, dblDeltaX, dblDeltaY)
        'AnchorCircPattern (pt3dOrigin, vecVecX, vecVecY, intNumber, dblStartAngle, dblRadius, intRotationDir, intBoundedSide)
        Dim AnchorPattern As New AnchorPattern(InsertOrigin, XVec, YVec)
        If Not IsNothing(AnchorPattern) Then
            AnchorPattern.BoundedSide = AnchorPattern.eBoundedSide.kNoBoundedSide
            AnchorPattern.Standard = Me.sAnchorType
            AnchorPattern.Grade = Me.sAnchorGrade
            AnchorPattern.BoltAssembly = Me.sAnchorAss
            AnchorPattern.ScrewDiameter = Me.dAnchorDia
            AnchorPattern.ScrewLength = Me.dAnchorLength

            ' A single bolt ignores NX and NY, but Dx and Dy are still set from the hole
            ' pattern.
            If CreateSingleBolt = True Then
                AnchorPattern.Nx = 1
                AnchorPattern.Ny = 1
            Else
                AnchorPattern.Nx = m_iHolePattern_NX
                AnchorPattern.Ny = m_iHolePattern_NY
            End If
            AnchorPattern.Dx = m_dHolePattern_DX
            AnchorPattern.Dy = m_dHolePattern_DY

            ' Registers the pattern under the Anchor_Bolt role with the shared AnchorNo before it
            ' is connected.
            Common.FinalizeObjectAsCreatedObjectInformaiton(AnchorPattern, CreatedEntityCollection, "Anchor_Bolt", AnchorNo)

            ' Connects the anchors to the WallBracket passed in, which is the plate, special part
            ' or connector they were placed for.
            AnchorPattern.Connect({WallBracket}, AtomicElement.eAssemblyLocation.kAssemblyLocationRelToParts)
        End If
    End Sub

    'Currect Version is obsolete, keep it here for reference only
    Private Sub CreateCircAnchorsAt(ByRef CreatedEntityCollection As List(Of CreatedObjectInformation), WallBracket As FilerObject,
                        CenterOrigin As Point3d, NoOfAnchor As Integer, AngleOffset As Double, XVec As Vector3d, YVec As Vector3d, ByRef AnchorNo As Integer)

        'AnchorPattern (pt3dOrigin, vecVecX, vecVecY, intNumberX, intNumberY, intBoundedSide, dblDeltaX, dblDeltaY)
        'AnchorCircPattern (pt3dOrigin, vecVecX, vecVecY, intNumber, dblStartAngle, dblRadius, intRotationDir, intBoundedSide)
        Dim AnchorPattern As New AnchorPattern(CenterOrigin, XVec, YVec)
        If Not IsNothing(AnchorPattern) Then
            AnchorPattern.BoundedSide = AnchorPattern.eBoundedSide.kNoBoundedSide
            ' Takes the full DX as the radius, whereas the circle loops in CreateObjects place
            ' anchors DX/2 from the centre.
            AnchorPattern.Radius = m_dHolePattern_DX
            AnchorPattern.Standard = Me.sAnchorType
            AnchorPattern.Grade = Me.sAnchorGrade
            AnchorPattern.BoltAssembly = Me.sAnchorAss
            AnchorPattern.ScrewDiameter = Me.dAnchorDia
            AnchorPattern.ScrewLength = Me.dAnchorLength

            ' Only Nx is taken from the hole pattern; NY and DY are not applied here.
            AnchorPattern.Nx = m_iHolePattern_NX
            Common.FinalizeObjectAsCreatedObjectInformaiton(AnchorPattern, CreatedEntityCollection, "Anchor_Bolt", AnchorNo)

            AnchorPattern.Connect({WallBracket}, AtomicElement.eAssemblyLocation.kAssemblyLocationRelToParts)
        End If
    End Sub

    ''' <summary>
    ''' Builds the rod polyline for one support, starting at the rail and ending at the wall
    ''' side. The result has 1 point for types 500 and up, 2 points when only the offset or only
    ''' the height is zero, and 3 points otherwise. The ByRef Yaxis and Zaxis come back to the
    ''' callers as RodXDirInbound and RodYDirInbound. RetOffset returns the shift applied to the
    ''' first point.
    ''' </summary>
    Private Function GetRodPoints(StartPoint As Point3d, DirectionVector As Vector3d, SegDat As SegementData, DistanceToBracket As Double, _
                                  WallPlateThickness As Double, ByRef Yaxis As Vector3d, ByRef Zaxis As Vector3d, ByRef RetOffset As Double) As List(Of Point3d)
        Dim RetVal As New List(Of Point3d)

        ' Cross vector of the segment data. The starting side axis is derived from it.
        Dim CrossVec As Vector3d = SegDat.CrossVector

        ' The first rod point lies DistanceToBracket along the rail from StartPoint. For example,
        ' the third support of a segment with start 300 and spacing 1700 sits at 300 + 2 x 1700 =
        ' 3700.
        RetVal.Add(Common.GetPointInDirection(StartPoint, DirectionVector, DistanceToBracket))
        ' Starting frame: Yaxis is perpendicular to the rail and the segment's cross vector,
        ' and Zaxis is perpendicular to both. The branches below may replace them.
        Yaxis = DirectionVector.CrossProduct(CrossVec)
        ' For connector types no branch below changes Yaxis, so the final recomputation of Zaxis
        ' yields this same vector.
        Zaxis = DirectionVector.CrossProduct(Yaxis)

        ' Signed shift of the first point off the rail centreline. It stays 0 on a vertical
        ' segment when ConPerpToRail is 0.
        Dim dRodLeghthAdjust As Double = 0.0
        ' Plate types and special-part-plus-rod types build a rod. Connector types go to the final
        ' Else.
        If (m_iWallPlateType < Common.eWallMountType.eWallMount_SpecialPart) Then
            ' Rail profile type, looked up for its DSTV H1 value.
            Dim RailProfileType = ProfilesManager.GetProfileType(New ProfileName(m_sRailProfile))

            ' Zero offset with a non-zero height gives a rod that only rises or drops from the
            ' rail. The ElseIf gives a rod that only runs out to the wall. The Else gives a
            ' rise or drop followed by an outward leg.
            If ((m_dOffsetFromWall = 0.0) AndAlso (m_dRodConnectionHeight <> 0.0)) Then

                Select Case (m_iConPerpToRail)
                    Case 0
                        ' On a vertical segment the first point is not moved, dRodLeghthAdjust
                        ' stays 0, and the full height, less the Z offset and the thickness,
                        ' becomes the rod.
                        If (SegDat.Alignment <> Common.WallRail_SegementData.HR_Seg_Align_Vertical) Then
                            If (SegDat.Alignment = Common.WallRail_SegementData.HR_Seg_Align_Horizontal) Then
                                ' On a horizontal segment the rod start moves half the rail
                                ' depth towards the connection side, so the rod begins at the
                                ' rail surface. For example H1 42.4 gives 21.2.
                                dRodLeghthAdjust = RailProfileType.GetDSTVValues.H1 / 2.0
                                ' The shift takes the sign of the height, so a dropping rod starts
                                ' on the lower face of the rail.
                                dRodLeghthAdjust = If((m_dRodConnectionHeight > 0.0), dRodLeghthAdjust, -dRodLeghthAdjust)
                                RetVal(0) = Common.GetPointInDirection(RetVal.First, SegDat.TrueToGround, dRodLeghthAdjust)
                            Else
                                ' Angle between the rail and the horizontal plane through
                                ' StartPoint. The slope correction uses it.
                                Dim RailVectorAngleToHorizontal As Double = DirectionVector.GetAngleTo(New Plane(StartPoint, Vector3d.kZAxis))
                                ' For a sloped segment H1 / 2 / Sin(a) * Tan(a) equals H1 / 2
                                ' / Cos(a), the vertical distance from the rail centreline to
                                ' its surface. With H1 42.4 and a 30 degree slope that is 21.2
                                ' / 0.866 = 24.48.
                                dRodLeghthAdjust = RailProfileType.GetDSTVValues.H1 / 2.0 / Math.Sin(RailVectorAngleToHorizontal) * Math.Tan(RailVectorAngleToHorizontal)
                                dRodLeghthAdjust = If((m_dRodConnectionHeight > 0.0), dRodLeghthAdjust, -dRodLeghthAdjust)
                                RetVal(0) = Common.GetPointInDirection(RetVal.First, SegDat.TrueToGround, dRodLeghthAdjust)

                            End If
                        End If
                        ' With m_iConPerpToRail 0 the rod follows TrueToGround. With 1,
                        ' further down, it follows PerpToSegVec.
                        Zaxis = SegDat.TrueToGround
                    ' Case 1 shifts by plain H1/2 along PerpToSegVec. It applies no slope
                    ' correction and runs on vertical segments as well.
                    Case 1
                        dRodLeghthAdjust = RailProfileType.GetDSTVValues.H1 / 2.0
                        dRodLeghthAdjust = If((m_dRodConnectionHeight > 0.0), dRodLeghthAdjust, -dRodLeghthAdjust)
                        RetVal(0) = Common.GetPointInDirection(RetVal.First, SegDat.PerpToSegVec, dRodLeghthAdjust)
                        Zaxis = SegDat.PerpToSegVec
                End Select

                ' Swap so that Yaxis is the rod direction chosen above and Zaxis is the former
                ' side axis. Range below is applied along the new Yaxis.
                Dim tempZ As New Vector3d(Yaxis)

                Yaxis = Zaxis
                Zaxis = tempZ

                ' Rod length is the connection height less the surface shift, the plate offset
                ' Z and the plate thickness. For example 150 - 21.2 - 0 - 10 = 118.8, then
                ' signed like RodConnectionHeight.
                Dim Range As Double = Math.Abs(m_dRodConnectionHeight) _
                                      - Math.Abs(dRodLeghthAdjust) _
                                      - Math.Abs(m_dWallPlate_Offset_Z) _
                                      - Math.Abs(WallPlateThickness)
                ' Signed so the leg runs up for a positive height and down for a negative one. For
                ' example, a height of -150 gives -118.8 with the values above.
                Range = If((m_dRodConnectionHeight > 0.0), Range, -Range)
                ' Second and last point; this branch returns two points.
                RetVal.Add(Common.GetPointInDirection(RetVal.Last, Yaxis, Range))
                RetOffset = dRodLeghthAdjust

            ElseIf ((m_dOffsetFromWall <> 0.0) AndAlso (m_dRodConnectionHeight = 0.0)) Then
                ' The start moves H1/2 along the starting side axis, with the sign of the offset.
                dRodLeghthAdjust = RailProfileType.GetDSTVValues.H1 / 2.0
                dRodLeghthAdjust = If((m_dOffsetFromWall > 0.0), dRodLeghthAdjust, -dRodLeghthAdjust)
                RetVal(0) = Common.GetPointInDirection(RetVal.First, Yaxis, dRodLeghthAdjust)
                ' Rod length here is |OffsetFromWall| - H1/2 - |WallPlate_Offset_Z| -
                ' thickness. With 200, 21.2, 0 and 10 that is 168.8. For a positive offset it
                ' is negated and then applied along -Yaxis.
                Dim Range As Double = Math.Abs(m_dOffsetFromWall) _
                                      - Math.Abs(dRodLeghthAdjust) _
                                      - Math.Abs(m_dWallPlate_Offset_Z) _
                                      - Math.Abs(WallPlateThickness)
                ' With offset 200, Range is -168.8 applied along -Yaxis, so the end moves +168.8
                ' along Yaxis. With offset -200, Range is 168.8 along -Yaxis.
                Range = If((m_dOffsetFromWall > 0.0), -Range, Range)
                RetVal.Add(Common.GetPointInDirection(RetVal.Last, Yaxis.Negate, Range))
                RetOffset = dRodLeghthAdjust
            Else
                ' Also taken when offset and height are both zero. The height leg then ends on the
                ' first point, and xDX is 0 - 0 - 10 = -10, flipped to 10 because the offset is
                ' not positive.
                Select Case (m_iConPerpToRail)
                    Case 0
                        ' On a vertical segment no height leg is added, so the rod has only the
                        ' outward leg and two points.
                        If (SegDat.Alignment <> Common.WallRail_SegementData.HR_Seg_Align_Vertical) Then
                            ' The height leg is added before the first point is moved. Its end
                            ' is therefore measured from the rail centreline, not from the
                            ' shifted surface point.
                            RetVal.Add(Common.GetPointInDirection(RetVal.First, SegDat.TrueToGround, m_dRodConnectionHeight))
                            ' Here a horizontal segment is recognised by PerpToSegVec being
                            ' parallel to the Z axis, not by the Alignment value used in the
                            ' branch above.
                            If (SegDat.PerpToSegVec.IsParallelTo(Vector3d.kZAxis)) Then
                                dRodLeghthAdjust = RailProfileType.GetDSTVValues.H1 / 2.0
                                dRodLeghthAdjust = If((m_dRodConnectionHeight > 0.0), dRodLeghthAdjust, -dRodLeghthAdjust)
                                RetVal(0) = Common.GetPointInDirection(RetVal.First, SegDat.TrueToGround, dRodLeghthAdjust)
                            Else
                                Dim RailVectorAngleToHorizontal As Double = DirectionVector.GetAngleTo(New Plane(StartPoint, Vector3d.kZAxis))
                                ' Same vertical surface offset as for a sloped segment, H1 / 2
                                ' / Cos(a). With H1 42.4 at 30 degrees the start moves 24.48.
                                dRodLeghthAdjust = RailProfileType.GetDSTVValues.H1 / 2.0 / Math.Sin(RailVectorAngleToHorizontal) * Math.Tan(RailVectorAngleToHorizontal)
                                dRodLeghthAdjust = If((m_dRodConnectionHeight > 0.0), dRodLeghthAdjust, -dRodLeghthAdjust)
                                RetVal(0) = Common.GetPointInDirection(RetVal.First, SegDat.TrueToGround, dRodLeghthAdjust)

                            End If
                        End If
                        Zaxis = SegDat.TrueToGround
                    Case 1
                        ' The height leg runs along PerpToSegVec from the unshifted first point.
                        ' The start is moved by H1/2 only afterwards.
                        RetVal.Add(Common.GetPointInDirection(RetVal.First, SegDat.PerpToSegVec, m_dRodConnectionHeight))
                        dRodLeghthAdjust = RailProfileType.GetDSTVValues.H1 / 2.0
                        dRodLeghthAdjust = If((m_dRodConnectionHeight > 0.0), dRodLeghthAdjust, -dRodLeghthAdjust)
                        RetVal(0) = Common.GetPointInDirection(RetVal.First, SegDat.PerpToSegVec, dRodLeghthAdjust)
                        Zaxis = SegDat.PerpToSegVec
                End Select

                ' The outward direction is the rail crossed with the height direction, so it is
                ' perpendicular to both.
                Yaxis = DirectionVector.CrossProduct(Zaxis)
                ' The outward leg deducts only the plate offset Z and the thickness, not half
                ' the rail depth. With offset 200, offset Z 0 and thickness 10 the leg is 190,
                ' negated for a negative offset.
                Dim xDX As Double = Math.Abs(m_dOffsetFromWall) _
                                    - Math.Abs(m_dWallPlate_Offset_Z) _
                                    - Math.Abs(WallPlateThickness)
                ' The sign follows the offset. With offset -200 the leg becomes -190.
                xDX = If((m_dOffsetFromWall > 0.0), xDX, -xDX)
                RetVal.Add(Common.GetPointInDirection(RetVal.Last, Yaxis, xDX))
                RetOffset = dRodLeghthAdjust
            End If
        Else
            ' Connector types build no rod. Only half the rail depth is returned, and
            ' CreateObjects uses it to shift underside connectors.
            Dim RailProfileType = ProfilesManager.GetProfileType(New ProfileName(m_sRailProfile))
            dRodLeghthAdjust = RailProfileType.GetDSTVValues.H1 / 2.0
            RetOffset = dRodLeghthAdjust
        End If

        ' Whatever branch ran, Yaxis ends as the last leg of the rod and Zaxis as the rail
        ' direction crossed with it. These are not normalised; their length is the leg length.
        ' With a single point (types 500 and up), Yaxis keeps the value from the cross product
        ' above.
        Select Case (RetVal.Count)
            Case 2
                Yaxis = RetVal.Last.Subtract(RetVal.First)
            Case 3
                Yaxis = RetVal.Last.Subtract(RetVal(1))
        End Select
        Zaxis = DirectionVector.CrossProduct(Yaxis)


        ' The first two branches return two points. The third returns three, except on a vertical
        ' segment with ConPerpToRail 0, where it returns two. Connector types get one point.
        Return RetVal
    End Function

End Class
