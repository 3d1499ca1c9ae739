' Stand-in for the drawing editor's database of the CAD host, which can't run here: a drawing with
' its block table, model space and entities (lines, circles, 3D polylines), transactions, object ids
' and handles. A drawing file is plain text: the units, then one entity a line, e.g.
'   INSUNITS 4
'   LINE 0,0,0 1000,0,0
'   3DPOLY 0,0,0 1000,0,0 1000,1000,0
Imports System.IO
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    ''' <summary>Drawing units, numbered as the drawing's INSUNITS.</summary>
    Public Enum UnitsValue
        Undefined = 0
        Inches = 1
        Feet = 2
        Miles = 3
        Millimeters = 4
        Centimeters = 5
        Meters = 6
    End Enum

    Public Enum BlockScaling
        Uniform = 1
    End Enum

    Public Enum Poly3dType
        SimplePoly
    End Enum

    Public Enum DxfCode
        Start = 0
    End Enum

    Public Structure TypedValue
        Friend ReadOnly TypeCode As DxfCode, Value As Object

        Public Sub New(typeCode As DxfCode, value As Object)
            Me.TypeCode = typeCode
            Me.Value = value
        End Sub
    End Structure

    Public NotInheritable Class UnitsConverter
        ''' <summary>Millimetres in one unit, by UnitsValue; unitless counts as millimetres.</summary>
        Private Shared ReadOnly s_Millimetres As Double() = {1, 25.4, 304.8, 1609344, 1, 10, 1000}

        Public Shared Function GetConversionFactor(fromUnits As UnitsValue, toUnits As UnitsValue) As Double
            ' The table covers units 0 to 6 only; any other unit, such as yards or microns, which
            ' AutoCAD's UnitsValue has and its converter handles, throws IndexOutOfRangeException
            ' here.
            Return s_Millimetres(fromUnits) / s_Millimetres(toUnits)
        End Function
    End Class

    Public Structure Handle
        Private ReadOnly m_Value As Long

        Friend Sub New(value As Long)
            m_Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return m_Value.ToString("X")
        End Function
    End Structure

    ''' <summary>Every object of every open drawing, by id.</summary>
    Friend Module DrawingObjects
        Friend ReadOnly All As New Dictionary(Of Long, DBObject)
    End Module

    Public Structure ObjectId
        Public Sub New(id As Long)
            OldId = id
        End Sub

        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId(0)
            End Get
        End Property

        Public ReadOnly Property OldId As Long

        Friend ReadOnly Property Target As DBObject
            Get
                Dim found As DBObject = Nothing
                If Not DrawingObjects.All.TryGetValue(OldId, found) Then Throw New InvalidOperationException("No drawing object has the id " & OldId.ToString() & ".")
                Return found
            End Get
        End Property

        ''' <summary>The drawing that holds the object.</summary>
        Public ReadOnly Property Database As Database
            Get
                Return Target.Database
            End Get
        End Property

        ''' <summary>
        ''' No transaction is needed or recorded here, and the same instance comes back every time;
        ''' in AutoCAD, ObjectId.GetObject opens the object through the top transaction.
        ''' </summary>
        Public Function GetObject(mode As OpenMode) As DBObject
            Return Target.OpenAs(mode)
        End Function

        Public Function Open(mode As OpenMode) As DBObject
            Return Target.OpenAs(mode)
        End Function

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.OldId = b.OldId
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.OldId <> b.OldId
        End Operator
    End Structure

    Public Class ObjectIdCollection
        Friend ReadOnly Items As New List(Of ObjectId)

        Public Sub Add(id As ObjectId)
            Items.Add(id)
        End Sub
    End Class

    ''' <summary>
    ''' An object of a drawing. Once in a drawing it must be opened for write (or upgraded) before it
    ''' is changed; an erased object can't be opened.
    ''' </summary>
    Public MustInherit Class DBObject
        Friend Id As Long
        Friend Database As Database
        Friend IsErased As Boolean
        Private m_ForWrite As Boolean

        Friend ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Id)
            End Get
        End Property

        Friend Function OpenAs(mode As OpenMode) As DBObject
            If IsErased Then Throw New InvalidOperationException(Me.GetType().Name & " " & Id.ToString() & " was erased.")
            m_ForWrite = mode = OpenMode.ForWrite
            Return Me
        End Function

        Friend Sub CheckWrite()
            If Database IsNot Nothing AndAlso Not m_ForWrite Then Throw New InvalidOperationException(Me.GetType().Name & " " & Id.ToString() & " is not open for write.")
        End Sub

        Public Sub UpgradeOpen()
            m_ForWrite = True
        End Sub

        Public Sub Close()
            m_ForWrite = False
        End Sub

        Public Sub Dispose()
            Close()
        End Sub

        Public Sub [Erase]()
            [Erase](True)
        End Sub

        Public Sub [Erase](doErase As Boolean)
            CheckWrite()
            IsErased = doErase
        End Sub

        Public Shared Operator =(a As DBObject, b As DBObject) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(a As DBObject, b As DBObject) As Boolean
            Return a IsNot b
        End Operator
    End Class

    Public MustInherit Class Entity
        Inherits DBObject

        Friend HandleValue As Long
        Friend Owner As BlockTableRecord

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(HandleValue)
            End Get
        End Property

        Public Property ColorIndex As Integer = 256

        ''' <summary>Shows the entity as picked on screen; there is no screen here.</summary>
        Public Sub Highlight()
        End Sub

        ''' <summary>The entity's type as a selection filter names it.</summary>
        Friend MustOverride ReadOnly Property DxfName As String

        Friend MustOverride Function Copy() As Entity
    End Class

    Public Class Line
        Inherits Entity

        ''' <summary>
        ''' StartPoint and EndPoint are read-only in this stub, while AutoCAD's Line lets both be
        ''' set.
        ''' </summary>
        Public Sub New(startPoint As Point3d, endPoint As Point3d)
            Me.StartPoint = startPoint
            Me.EndPoint = endPoint
        End Sub

        Public ReadOnly Property StartPoint As Point3d
        Public ReadOnly Property EndPoint As Point3d

        Friend Overrides ReadOnly Property DxfName As String = "LINE"

        Friend Overrides Function Copy() As Entity
            Return New Line(StartPoint, EndPoint)
        End Function

        Public Overrides Function ToString() As String
            Return DxfName & " " & StartPoint.ToString() & " " & EndPoint.ToString()
        End Function
    End Class

    Public Class Circle
        Inherits Entity

        ''' <summary>
        ''' Center, normal and radius stay private here; AutoCAD's Circle exposes Center, Normal and
        ''' Radius as properties.
        ''' </summary>
        Private ReadOnly m_Center As Point3d, m_Normal As Vector3d, m_Radius As Double

        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            m_Center = center
            m_Normal = normal
            m_Radius = radius
        End Sub

        Friend Overrides ReadOnly Property DxfName As String = "CIRCLE"

        Friend Overrides Function Copy() As Entity
            Return New Circle(m_Center, m_Normal, m_Radius)
        End Function

        Public Overrides Function ToString() As String
            Return DxfName & " " & m_Center.ToString() & " R" & Autodesk.AdvanceSteel.Geometry.Point3d.Num(m_Radius)
        End Function
    End Class

    Public Class PolylineVertex3d
        Inherits DBObject

        Friend Sub New(position As Point3d)
            Me.Position = position
        End Sub

        Public ReadOnly Property Position As Point3d
    End Class

    ''' <summary>A 3D polyline; enumerating it gives its vertices' ObjectIds.</summary>
    Public Class Polyline3d
        Inherits Entity
        Implements IEnumerable(Of ObjectId)

        Friend ReadOnly Vertices As New List(Of PolylineVertex3d)

        ''' <summary>
        ''' polyType and closed are ignored, so the polyline is always open here; AutoCAD's
        ''' constructor makes a closed polyline when closed is True.
        ''' </summary>
        Public Sub New(polyType As Poly3dType, points As Point3dCollection, closed As Boolean)
            For i = 0 To points.Count - 1
                Vertices.Add(New PolylineVertex3d(points(i)))
            Next
        End Sub

        ''' <summary>
        ''' Appends or prepends each line that meets either end, and repeats until no more line does.
        ''' Lines that never meet the polyline are left out.
        ''' </summary>
        Public Sub JoinEntities(entities As Entity())
            CheckWrite()
            Dim waiting As List(Of Line) = entities.OfType(Of Line)().ToList()
            Dim joined As Boolean = True
            While joined AndAlso waiting.Count > 0
                joined = False
                For Each candidate In waiting.ToList()
                    Dim first As Point3d = Vertices.First().Position, last As Point3d = Vertices.Last().Position
                    If candidate.StartPoint.IsEqualTo(last, Tolerance.Global) Then
                        AddVertex(Vertices.Count, candidate.EndPoint)
                    ElseIf candidate.EndPoint.IsEqualTo(last, Tolerance.Global) Then
                        AddVertex(Vertices.Count, candidate.StartPoint)
                    ElseIf candidate.EndPoint.IsEqualTo(first, Tolerance.Global) Then
                        AddVertex(0, candidate.StartPoint)
                    ElseIf candidate.StartPoint.IsEqualTo(first, Tolerance.Global) Then
                        AddVertex(0, candidate.EndPoint)
                    Else
                        Continue For
                    End If
                    waiting.Remove(candidate)
                    joined = True
                Next
            End While
        End Sub

        Private Sub AddVertex(index As Integer, position As Point3d)
            Dim vertex As New PolylineVertex3d(position)
            Vertices.Insert(index, vertex)
            If Database IsNot Nothing Then Database.Keep(vertex)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Vertices.Select(Function(v) v.ObjectId).GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Friend Overrides ReadOnly Property DxfName As String = "POLYLINE"

        Friend Overrides Function Copy() As Entity
            Dim points As New Point3dCollection()
            Vertices.ForEach(Sub(v) points.Add(v.Position))
            Return New Polyline3d(Poly3dType.SimplePoly, points, False)
        End Function

        Public Overrides Function ToString() As String
            Return "3DPOLY " & String.Join(" ", Vertices.Select(Function(v) v.Position.ToString()))
        End Function
    End Class

    ''' <summary>A block: model space or a block definition. Enumerating it gives its entities' ObjectIds.</summary>
    Public Class BlockTableRecord
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)

        Public Const ModelSpace As String = "*Model_Space"
        Friend ReadOnly Entities As New List(Of Entity)

        Public Property Name As String = ""
        Public Property Units As UnitsValue
        Public Property BlockScaling As BlockScaling

        ''' <summary>
        ''' There is no check that the entity already belongs to a drawing: a second append here
        ''' gives it a new id and handle, whereas AutoCAD refuses an entity that is already in a
        ''' database.
        ''' </summary>
        Public Function AppendEntity(entity As Entity) As ObjectId
            CheckWrite()
            Database.Keep(entity)
            Take(entity)
            entity.UpgradeOpen()
            Return entity.ObjectId
        End Function

        ''' <summary>Moves the entities out of their owner into this block.</summary>
        Public Sub AssumeOwnershipOf(ids As ObjectIdCollection)
            For Each member In ids.Items
                Take(DirectCast(member.Target, Entity))
            Next
        End Sub

        Friend Sub Take(entity As Entity)
            If entity.Owner IsNot Nothing Then entity.Owner.Entities.Remove(entity)
            entity.Owner = Me
            Entities.Add(entity)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Entities.Where(Function(e) Not e.IsErased).Select(Function(e) e.ObjectId).ToList().GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits DBObject

        Friend ReadOnly Records As New Dictionary(Of String, BlockTableRecord)(StringComparer.OrdinalIgnoreCase)

        Public Function Has(name As String) As Boolean
            Return Records.ContainsKey(name)
        End Function

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Return Records(name).ObjectId
            End Get
        End Property

        Public Function Add(record As BlockTableRecord) As ObjectId
            CheckWrite()
            If Has(record.Name) Then Throw New ArgumentException("The drawing already has a block named " & record.Name & ".")
            Database.Keep(record)
            Records(record.Name) = record
            Return record.ObjectId
        End Function
    End Class

    ''' <summary>
    ''' Changes made through a transaction stay when it is committed. Disposed without Commit, it takes
    ''' the objects added during it out of the drawing again. Either way it closes what it opened or added.
    ''' </summary>
    Public Class Transaction
        Implements IDisposable

        Private ReadOnly m_Manager As TransactionManager
        Friend ReadOnly Added As New List(Of DBObject)
        Private ReadOnly m_Opened As New List(Of DBObject)
        Private m_Committed As Boolean

        Friend Sub New(manager As TransactionManager)
            m_Manager = manager
        End Sub

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Dim opened As DBObject = id.GetObject(mode)
            m_Opened.Add(opened)
            Return opened
        End Function

        ''' <summary>The drawing has no layers, so nothing is locked; the one caller passes openErased False.</summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
            Return GetObject(id, mode)
        End Function

        ''' <summary>
        ''' With add True nothing happens here; an object is rolled back only if Keep, through
        ''' AppendEntity or BlockTable.Add, recorded it. AutoCAD's call itself registers the object
        ''' with the transaction.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(item As DBObject, add As Boolean)
            If Not add Then item.IsErased = True
        End Sub

        Public Sub Commit()
            m_Committed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' On abort only the objects added during the transaction are erased; changes and
            ' erasures made to objects already in the drawing stay, whereas AutoCAD's abort undoes
            ' every change made in the transaction.
            If Not m_Committed Then Added.ForEach(Sub(item) item.IsErased = True)
            m_Opened.Concat(Added).ToList().ForEach(Sub(item) item.Close())
            m_Manager.Current = Nothing
        End Sub
    End Class

    Public Class TransactionManager
        Friend Current As Transaction

        Public Function StartTransaction() As Transaction
            ' A new transaction replaces the current one, and disposing any transaction clears
            ' Current. Nesting as AutoCAD allows it is therefore not modelled: objects added in an
            ' outer transaction after an inner one ends are not recorded and survive its abort.
            Current = New Transaction(Me)
            Return Current
        End Function
    End Class

    Public Class Database
        Implements IDisposable

        Private ReadOnly m_BlockTable As New BlockTable
        Private ReadOnly m_ByHandle As New Dictionary(Of Long, Entity)
        Private m_LastHandle As Long

        Public ReadOnly Property TransactionManager As New TransactionManager
        Public Property Insunits As UnitsValue = UnitsValue.Undefined

        ''' <summary>
        ''' Both arguments are ignored; the drawing always starts with a block table holding model
        ''' space alone, without the paper space, layers and other tables AutoCAD builds for a
        ''' default drawing.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            Keep(m_BlockTable)
            Dim space As New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace}
            Keep(space)
            m_BlockTable.Records(space.Name) = space
        End Sub

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return m_BlockTable.ObjectId
            End Get
        End Property

        Friend ReadOnly Property ModelSpace As BlockTableRecord
            Get
                Return m_BlockTable.Records(BlockTableRecord.ModelSpace)
            End Get
        End Property

        ''' <summary>Puts the object in this drawing: an id, a handle for an entity, ids for a polyline's vertices.</summary>
        Friend Sub Keep(item As DBObject)
            item.Id = StandInIds.NextId()
            item.Database = Me
            DrawingObjects.All(item.Id) = item
            TransactionManager.Current?.Added.Add(item)
            Dim asEntity = TryCast(item, Entity)
            If asEntity IsNot Nothing Then
                m_LastHandle += 1
                asEntity.HandleValue = m_LastHandle
                m_ByHandle(m_LastHandle) = asEntity
            End If
            Dim asPolyline = TryCast(item, Polyline3d)
            If asPolyline IsNot Nothing Then asPolyline.Vertices.ForEach(AddressOf Keep)
        End Sub

        ''' <summary>The entity with this handle (hexadecimal), or Nothing when there is none or it was erased.</summary>
        Friend Function FindByHandle(text As String) As Entity
            Dim value As Long
            Dim found As Entity = Nothing
            If Not Long.TryParse(text, NumberStyles.HexNumber, CultureInfo.InvariantCulture, value) OrElse
               Not m_ByHandle.TryGetValue(value, found) OrElse found.IsErased Then Return Nothing
            Return found
        End Function

        ''' <summary>Reads a drawing in the stand-in's plain text format into model space.</summary>
        Public Sub ReadDwgFile(fileName As String, share As FileShare, allowCPConversion As Boolean, password As String)
            ' share, allowCPConversion and password are ignored, and the file is the stub's text
            ' format, not DWG; an unknown first word throws FormatException naming the file and
            ' line.
            Dim lineNumber As Integer = 0
            For Each entry In File.ReadAllLines(fileName)
                lineNumber += 1
                Dim parts As String() = entry.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length = 0 Then Continue For
                Dim points As New Point3dCollection()
                For Each part In parts.Skip(1).Where(Function(p) p.Contains(","))
                    Dim xyz As Double() = part.Split(","c).Select(Function(c) Double.Parse(c, CultureInfo.InvariantCulture)).ToArray()
                    points.Add(New Point3d(xyz(0), xyz(1), xyz(2)))
                Next
                Select Case parts(0).ToUpperInvariant()
                    Case "INSUNITS"
                        Insunits = CType(Integer.Parse(parts(1), CultureInfo.InvariantCulture), UnitsValue)
                    Case "LINE"
                        Add(New Line(points(0), points(1)))
                    Case "3DPOLY"
                        Add(New Polyline3d(Poly3dType.SimplePoly, points, False))
                    Case Else
                        Throw New FormatException(fileName & " line " & lineNumber.ToString() & ": unknown entry " & parts(0))
                End Select
            Next
        End Sub

        Private Sub Add(item As Entity)
            Keep(item)
            ModelSpace.Take(item)
        End Sub

        ''' <summary>The file was read whole by ReadDwgFile, so there is nothing left to close.</summary>
        Public Sub CloseInput(closeFile As Boolean)
        End Sub

        ''' <summary>Defines (or defines anew) the block from the source drawing's model space.</summary>
        Public Function Insert(blockName As String, source As Database, preserveSourceDatabase As Boolean) As ObjectId
            Dim record As BlockTableRecord = Nothing
            If m_BlockTable.Records.TryGetValue(blockName, record) Then
                record.Entities.ForEach(Sub(e) e.IsErased = True)
            Else
                record = New BlockTableRecord With {.Name = blockName}
                Keep(record)
                m_BlockTable.Records(blockName) = record
            End If
            record.Units = source.Insunits
            For Each original In source.ModelSpace.Entities.Where(Function(e) Not e.IsErased)
                Dim copy As Entity = original.Copy()
                Keep(copy)
                record.Take(copy)
            Next
            Return record.ObjectId
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
