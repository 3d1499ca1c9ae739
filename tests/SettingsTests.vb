Imports Xunit
Imports System.IO
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess

''' <summary>
''' Most tests place a joint on Path3 through Host.Place, which prints messages into said and fills
''' the rule from the data root. The rule's settings are then read back by item name through a
''' HostFiler that Save filled.
''' </summary>
Public Class SettingsTests

    ''' <summary>Three points: two segments.</summary>
    Private Const Path3 As String = "0,0,0 2000,0,0 2000,3000,0"

    ''' <summary>Job 4: with both profiles in the library the 'Default' row gives the start values.</summary>
    <Fact>
    Public Sub StartValuesComeFromTheDefaultRow()
        Dim rule As WallRail = Nothing
        Dim said As String = Nothing
        Place(Path3, rule, said)
        Dim filer As New HostFiler()
        rule.Save(filer)
        ' Message 190024 is printed when the 'Default' row is used as it stands.
        Assert.Contains(AstCrtlDb.Instance.readGUI_PRP(190024), said)
        Assert.Equal("RailProfile=AS-NZS CHS - CF C350_L0#@§@#CHS 42.4x2.0 RodBendRadius=40 AnchorType=Chemical anchor AnchorAss=Nut and washer " &
                     "AnchorLength=110 Seg_0_MaxSpacing=1800 Seg_1_MaxSpacing=1800 Seg_1_StartOffset=300 Seg_1_EndOffset=300 Seg_1_VerticalAlign=1",
                     Items(filer, "RailProfile", "RodBendRadius", "AnchorType", "AnchorAss", "AnchorLength", "Seg_0_MaxSpacing",
                           "Seg_1_MaxSpacing", "Seg_1_StartOffset", "Seg_1_EndOffset", "Seg_1_VerticalAlign"))
        ' Three entries each for a two-segment path, while Save writes only Seg_0 and Seg_1 items.
        Assert.Equal({3, 3, 3, 3}, {rule.m_lstdMaxSpacing.Count, rule.m_lstdStartOffset.Count, rule.m_lstdEndOffset.Count, rule.m_lstiVerticalAlign.Count})
    End Sub

    ''' <summary>Job 4: a rail profile the library lacks sends the row back to the built-in values and the anchor of settings key 1.</summary>
    <Fact>
    Public Sub DefaultRowWithAMissingProfileFallsBackToBuiltInValues()
        Dim root = DataCopy(Sub(rules)
                                ' The row's profile is changed to one absent from the library, and
                                ' WallPlate_Offset_Z is set to 25. The 0 read back below shows the
                                ' whole row is dropped, not just the profile.
                                rules.Tables("RULE_WallRail").Rows(0)("RailProfile") = "AS-NZS CHS - CF C350_L0#@§@#CHS 99x9"
                                rules.Tables("RULE_WallRail").Rows(0)("WallPlate_Offset_Z") = 25.0
                            End Sub)
        Try
            Dim rule As WallRail = Nothing
            Dim said As String = Nothing
            ' The copied root is passed to Place, which points DataPath at it after OpenDrawing
            ' has reset it.
            Place(Path3, rule, said, root)
            Dim filer As New HostFiler()
            rule.Save(filer)
            Assert.Contains(AstCrtlDb.Instance.readGUI_PRP(197035), said)
            Assert.Contains(AstCrtlDb.Instance.readGUI_PRP(190025), said)
            Assert.DoesNotContain(AstCrtlDb.Instance.readGUI_PRP(190024), said)
            Assert.Equal("RailProfile=AS-NZS CHS - CF C350_L0#@§@#CHS 42.4x2.0 RodBendRadius=50 WallPlate_Offset_Z=0 Seg_0_MaxSpacing=2000 Seg_1_MaxSpacing=2000 " &
                         "AnchorType=Expansion anchor AnchorGrade=4.6 AnchorAss=Nut AnchorDia=10 AnchorLength=90",
                         Items(filer, "RailProfile", "RodBendRadius", "WallPlate_Offset_Z", "Seg_0_MaxSpacing", "Seg_1_MaxSpacing",
                               "AnchorType", "AnchorGrade", "AnchorAss", "AnchorDia", "AnchorLength"))
            Assert.Equal({3, 3, 3, 3}, {rule.m_lstdMaxSpacing.Count, rule.m_lstdStartOffset.Count, rule.m_lstdEndOffset.Count, rule.m_lstiVerticalAlign.Count})
        Finally
            ' Forget runs in Finally because DataPath is a process-wide environment variable.
            ' Without it, later tests would read the copy or a deleted folder. Host disables
            ' parallel test runs, so no other test sees the switch meanwhile.
            Forget(root)
        End Try
    End Sub

    ''' <summary>Job 5: three fixed pages, one page per segment, controls named as Save's items, default shapes, custom tables.</summary>
    <Fact>
    Public Sub RulePagesNameTheSavedItems()
        Dim rule As WallRail = Nothing
        Place(Path3, rule)
        Dim filer As New HostFiler()
        rule.Save(filer)
        Dim builder As New HostRuleUIBuilder()
        rule.GetRulePages(builder)
        ' Three fixed pages come first, followed by one page per segment. Both segment pages share
        ' the title id 190154.
        Assert.Equal({190151, 190152, 190153, 190154, 190154}, builder.Pages.Select(Function(p) p.TitleId))
        Assert.Equal({"Seg_0_StartOffset Seg_0_MaxSpacing Seg_0_EndOffset", "Seg_1_StartOffset Seg_1_MaxSpacing Seg_1_EndOffset"},
                     builder.Pages.Skip(3).Select(Function(p) String.Join(" ", p.Controls.Select(Function(c) c.Name))))
        Dim controls = builder.Pages.SelectMany(Function(p) p.Controls).ToList()
        ' Every control's name must read back a value from what Save wrote. That ties each page
        ' control to a saved item.
        Assert.All(controls, Sub(c) Assert.NotNull(filer.ReadItem(c.Name)))
        ' With no JointsGUIAllowedSections table, each profile selector offers a single default
        ' entry.
        Assert.Equal({"O"}, controls.Single(Function(c) c.Name = "RailProfile").Options)
        Assert.Equal({"D"}, controls.Single(Function(c) c.Name = "RodProfile").Options)
        Assert.Equal("WallPlateType:RULE_WallRail_PlateType CornerPrep:RULE_WallRail_PlateType_Cnr HolePattern:RULE_WallRail_HolePattern",
                     String.Join(" ", controls.Where(Function(c) c.Kind = "Custom").Select(Function(c) c.Name & ":" & c.Table)))
    End Sub

    ''' <summary>Job 5: a JointsGUIAllowedSections table gives each profile selector its WallRail rows, not another joint's.</summary>
    <Fact>
    Public Sub ProfileSelectorsOfferTheAllowedSectionsOfWallRail()
        Dim root = DataCopy(Sub(rules)
                                Dim table = rules.Tables.Add("JointsGUIAllowedSections")
                                table.Columns.Add("JointName") : table.Columns.Add("JointControl") : table.Columns.Add("AllowedSection")
                                table.Rows.Add("WallRail", "RailProfile", "CHS")
                                table.Rows.Add("HandRail", "RailProfile", "RHS")
                                table.Rows.Add("WallRail", "RailProfile", "Pipe")
                                table.Rows.Add("WallRail", "RodProfile", "Round bar")
                            End Sub)
        Try
            OpenDrawing("INSUNITS 4")
            ' OpenDrawing resets DataPath to DataRoot, so the copy is selected only after the
            ' drawing opens.
            Environment.SetEnvironmentVariable("DataPath", root)
            Dim builder As New HostRuleUIBuilder()
            ' A rule never placed still builds its pages.
            Call New WallRail().GetRulePages(builder)
            Dim controls = builder.Pages.SelectMany(Function(p) p.Controls).ToList()
            ' Only WallRail's rows for that control are kept, in table order. The HandRail row is
            ' excluded.
            Assert.Equal({"CHS", "Pipe"}, controls.Single(Function(c) c.Name = "RailProfile").Options)
            Assert.Equal({"Round bar"}, controls.Single(Function(c) c.Name = "RodProfile").Options)
        Finally
            Forget(root)
        End Try
    End Sub

    ''' <summary>Job 6: what Save wrote, loaded into a new joint and saved again, is the same, per-segment items included.</summary>
    <Fact>
    Public Sub Version2RoundTripKeepsEveryItem()
        Dim rule As WallRail = Nothing
        Place(Path3, rule)
        ' Each value here differs from the start values, so the comparison below proves that Load
        ' carries each one. Segment index 1 is changed in all four per-segment lists.
        rule.m_dRodWeldSize = 4 : rule.m_dOffsetFromWall = -180 : rule.m_iConPerpToRail = 1 : rule.m_iWallPlateType = 100
        rule.m_dWallPlateThickness = 12 : rule.m_dWallPlate_Offset_X = 5 : rule.m_dWallPlate_Offset_Y = 6 : rule.m_dWallPlate_Offset_Z = 7
        rule.m_iHolePattern = 2 : rule.m_dHolePattern_Rotation = 30 : rule.m_iSegmentIndex = 1
        rule.m_lstdMaxSpacing(1) = 1500 : rule.m_lstdStartOffset(1) = 250 : rule.m_lstdEndOffset(1) = 350 : rule.m_lstiVerticalAlign(1) = 0
        ' The Recorder keeps the order of writes but cannot be read back. The HostFiler is filled
        ' as well so that Load has a source.
        Dim written As New Recorder(), filer As New HostFiler()
        rule.Save(written)
        rule.Save(filer)
        Dim restored As New WallRail()
        restored.Load(filer)
        Dim rewritten As New Recorder()
        restored.Save(rewritten)
        ' The lists are compared in order, so Load followed by Save must reproduce every item, in
        ' the same sequence.
        Assert.Equal(written.Items, rewritten.Items)
        Assert.Equal({"Version=2", "Seg_1_MaxSpacing=1500", "Seg_1_StartOffset=250", "Seg_1_EndOffset=350", "Seg_1_VerticalAlign=0"},
                     rewritten.Items.Where(Function(i) i.StartsWith("V") OrElse i.StartsWith("Seg_1")))
    End Sub

    ''' <summary>Job 6: only a version 1 filer with the circle pattern (1) holds the rotation in HolePatternDY.</summary>
    <Theory>
    <InlineData(1, 1, 0.0, 45.0)>
    <InlineData(1, 0, 45.0, 99.0)>
    <InlineData(2, 1, 45.0, 99.0)>
    Public Sub LoadReadsTheRotationByVersionAndPattern(version As Integer, pattern As Integer, dy As Double, rotation As Double)
        OpenDrawing("INSUNITS 4")
        Dim filer As New HostFiler()
        filer.WriteVersion(version)
        filer.WriteItem(pattern, "HolePattern")
        filer.WriteItem(45.0, "HolePatternDY")
        filer.WriteItem(99.0, "HolePattern_Rotation")
        Dim rule As New WallRail()
        rule.Load(filer)
        ' Only version 1 with pattern 1 takes the rotation from HolePatternDY and leaves DY at 0.
        ' Every other case reads both items as written.
        Assert.Equal({dy, rotation}, {rule.m_dHolePattern_DY, rule.m_dHolePattern_Rotation})
    End Sub

    Private Shared Function Items(filer As IFiler, ParamArray names As String()) As String
        ' Invariant formatting keeps decimals such as 4.6 fixed. A name the filer lacks gives
        ' Nothing, which Convert.ToString turns into an empty value, so it shows as "name=".
        Return String.Join(" ", names.Select(Function(n) n & "=" & Convert.ToString(filer.ReadItem(n), CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>A data root in a temp folder: the strings and the rule tables after the change.</summary>
    Private Shared Function DataCopy(change As Action(Of DataSet)) As String
        ' A random folder name keeps copies from clashing. The caller must pass the result to
        ' Forget.
        Dim root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(root)
        File.Copy(Path.Combine(DataRoot, "AstCrtlDb.xml"), Path.Combine(root, "AstCrtlDb.xml"))
        Dim rules As New DataSet()
        ' The rule tables are loaded into a DataSet so that change can edit rows or add tables
        ' before they are written out.
        rules.ReadXml(Path.Combine(DataRoot, "AstorRules.xml"))
        change(rules)
        ' WriteSchema stores column types and any added tables with the data, so the double 25.0
        ' and the new table read back as written.
        rules.WriteXml(Path.Combine(root, "AstorRules.xml"), XmlWriteMode.WriteSchema)
        Return root
    End Function

    Private Shared Sub Forget(root As String)
        Environment.SetEnvironmentVariable("DataPath", DataRoot)
        Directory.Delete(root, True)
    End Sub

    ''' <summary>A filer that lists what Save writes, in order, as "name=value".</summary>
    Private Class Recorder
        Implements IFiler
        ''' <summary>
        ''' Items is filled in write order, with the version as "Version=n".
        ''' </summary>
        Public ReadOnly Items As New List(Of String)

        Public Sub WriteVersion(version As Integer) Implements IFiler.WriteVersion
            Items.Add("Version=" & version)
        End Sub

        Public Function ReadVersion() As Integer Implements IFiler.ReadVersion
            ' Reading is never needed, because this filer only captures what Save writes. Loading
            ' from it throws.
            Throw New NotSupportedException()
        End Function

        Public Sub WriteItem(value As Object, name As String) Implements IFiler.WriteItem
            Items.Add(name & "=" & Convert.ToString(value, CultureInfo.InvariantCulture))
        End Sub

        Public Function ReadItem(name As String) As Object Implements IFiler.ReadItem
            Throw New NotSupportedException()
        End Function
    End Class

End Class
