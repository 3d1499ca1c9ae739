' Builds a wall mount in an Advance Steel model, either as a special part placed from a drawing
' block in the shared Symbols folder, or as a plate with optional corner fillets. The caller sets
' the frame through the constructor or InsertOrigin and chooses WallMountType. The block route
' needs SpecialPartName before the SpecialPart overload of Create. The plate route needs
' PlatePlane and PlateDetails before the Plate overload. Each Create stores its placement origin
' and in-plane vectors for the Created properties and passes every new object to
' FinalizeObjectAsCreatedObjectInformaiton with the caller's collection and role counter.
Imports ASSettings
Imports ASGeometryMgd
Imports ASProfilesMgd
Imports ASModelerMgd
Imports Autodesk.AdvanceSteel
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.DatabaseServices
Imports Autodesk.AdvanceSteel.Arithmetic
Imports Autodesk.AdvanceSteel.CADLink.Database
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.Dimension
Imports Autodesk.AdvanceSteel.Modelling
Public Class CreateWallMount
	Private m_WallMountType As eWallMountType
	Private m_sRodProfileName As String
	Private m_sHRProfileName As String
	Private m_iBlockUnits As Integer
	Private m_sBlockName As String
	Private m_oidBlockName As Autodesk.AutoCAD.DatabaseServices.ObjectId
	''' <summary>
	''' Only SpecialPartName sets this flag; while it is False, the SpecialPart overload of Create
	''' prints a failure message and inserts nothing.
	''' </summary>
	Dim m_bBlockFound As Boolean = False
	Private m_pPlanePlate As Plane
	Private m_ptOrigin As Point3d
	Private m_vXAxis As Vector3d, m_vYAxis As Vector3d, m_vZAxis As Vector3d
	Private m_dThickness As Double, m_dLength As Double, m_dWidth As Double, m_dXOffset As Double, m_dYOffset As Double, m_dZOffset As Double, m_dDia As Double
	Private m_iNX As Integer, m_iNY As Integer, m_dDX As Double, m_dDY As Double
	Private m_dtrWallMountBracketData As System.Data.DataRow
	''' <summary>
	''' These hold the frame recorded by the most recent Create call and are read back through
	''' CreatedOrigin and the Created vector properties.
	''' </summary>
	Private m_Return_Origin As Point3d
	Private m_Return_XVector As Vector3d, m_Return_YVector As Vector3d
	Dim RailAndRodConnect(1) As FilerObject, RodAndPlateConnect(1) As FilerObject

	Sub New()

	End Sub
	''' <summary>
	''' All three axes are normalized on entry; the plate route uses the Z axis as the plate's
	''' second in-plane direction.
	''' </summary>
	Sub New(OriginOnCentreLineOfPipe As Point3d, Xaxis As Vector3d, YAxis As Vector3d, Zaxis As Vector3d)

		m_ptOrigin = New Point3d(OriginOnCentreLineOfPipe)
		m_vXAxis = Xaxis.Normalize()
		m_vYAxis = YAxis.Normalize()
		m_vZAxis = Zaxis.Normalize()

	End Sub

	WriteOnly Property InsertOrigin As Point3d
		Set(value As Point3d)
			m_ptOrigin = value
		End Set
	End Property

	WriteOnly Property WallMountType As eWallMountType
		Set(value As eWallMountType)
			m_WallMountType = value
		End Set
	End Property


	WriteOnly Property SpecialPartName As String
		Set(value As String)

			' The file is looked up under DataPath\Shared\Support\Symbols with a trailing
			' separator, so value must be a file name relative to that folder, extension included,
			' for File.Exists to find it.
			Dim strRootPath As String = System.IO.Path.Combine(Autodesk.AdvanceSteel.ASSettings.ASSettingsHandler.Instance.GetValue("HKEY_LOCAL_MACHINE\\Environment", "DataPath", ""), "Shared", "Support", "Symbols") & System.IO.Path.DirectorySeparatorChar
			m_sBlockName = strRootPath & value
			m_bBlockFound = System.IO.File.Exists(m_sBlockName)
			If m_bBlockFound = True Then
				' If no block named after the file is in the drawing, the DWG is inserted as a
				' block and its id kept; otherwise the id from IsBlockNameExist is kept and
				' ExternalBlockScale gets the file path and the units field.
				If IsBlockNameExist(System.IO.Path.GetFileNameWithoutExtension(value), m_oidBlockName, m_iBlockUnits) = False Then
					m_oidBlockName = InsertDwgAsBlock2(m_sBlockName, m_iBlockUnits)
				Else
					ExternalBlockScale(m_sBlockName, m_iBlockUnits)
				End If
			End If
		End Set

	End Property
	Public Sub InitaliseBlockScale(FileName As String)
		ExternalBlockScale(FileName, m_iBlockUnits)
	End Sub
	''' <summary>
	''' For example, an offset of 100 with insert units set to inches (code 1) returns 3.93701.
	''' </summary>
	Public Function GetScaledValue(Offset As Double) As Double
		Return Offset * GetSPScaleBasedOnInunits()
	End Function
	Public Property PlatePlane As Plane
		Get
			Return m_pPlanePlate
		End Get
		Set(value As Plane)
			m_pPlanePlate = value
		End Set
	End Property
	Public Sub PlateDetails(Thickness As Double, Length As Double, Width As Double,
	 XOffset As Double, YOffset As Double, ZOffset As Double)
		m_dThickness = Thickness
		m_dLength = Length
		m_dWidth = Width
		m_dXOffset = XOffset
		m_dYOffset = YOffset
		m_dZOffset = ZOffset
	End Sub

	Public Function Create(ByRef CreatedEntityCollection As List(Of CreatedObjectInformation),
						   Role As String, ByRef RoleNo As Integer, ByRef WallPart As SpecialPart) As Boolean

		Dim lRetVal As Boolean = False
		If m_bBlockFound Then


			Dim mInsertMat As New Matrix3d

			' Z is taken as X cross Y rather than the stored Z axis, so the insertion frame is
			' right-handed.
			mInsertMat.SetCoordSystem(m_ptOrigin, m_vXAxis, m_vYAxis, m_vXAxis.CrossProduct(m_vYAxis))

			m_Return_Origin = New Point3d(m_ptOrigin)
			m_Return_XVector = New Vector3d(m_vXAxis)
			m_Return_YVector = New Vector3d(m_vYAxis)

			WallPart = New Modelling.SpecialPart(mInsertMat)
			WallPart.WriteToDb()

			WallPart.Role = Role
			' The AutoCAD block id is converted through OldId to the Advance Steel id type, and
			' the scale passed is always 1.0.
			WallPart.SetBlock(New CADLink.Database.ObjectId(m_oidBlockName.OldId), 1.0)
			FinalizeObjectAsCreatedObjectInformaiton(WallPart, CreatedEntityCollection, Role, RoleNo)
			lRetVal = True
		Else
			PrintMessage("Special Part Creation(" & m_sBlockName & "): " & Role & "#" & RoleNo.ToString & " Failed!", True)
		End If
		Return lRetVal
	End Function
	Public Function Create(ByRef CreatedEntityCollection As List(Of CreatedObjectInformation),
						Role As String, ByRef RoleNo As Integer, ByRef WallPlate As Plate,
						CornerTreatment As Integer, CornerTreatmentValue As Double) As Boolean

		Dim lRetVal As Boolean = False

		'Create Start point of plate extrusion
		Dim AXOriginMid As Point3d = Common.GetPointInDirection(Common.GetPointInDirection(m_ptOrigin, m_vXAxis, m_dXOffset), m_vZAxis, m_dYOffset)

		m_Return_Origin = New Point3d(AXOriginMid)
		m_Return_XVector = New Vector3d(m_vXAxis)
		' The plate spans X and Z, so the Z axis is stored as the returned Y vector.
		m_Return_YVector = New Vector3d(m_vZAxis)

		'Create Points for the plate as per its origin
		Dim ThePlatePoints() As Point3d = GetPlatePointsWCS(AXOriginMid, m_dLength, m_dWidth, m_vXAxis, m_vZAxis)

		' The plate is built in m_pPlanePlate, so PlatePlane must be set first; the outline points
		' are in world coordinates.
		WallPlate = New Modelling.Plate(m_pPlanePlate, ThePlatePoints, m_dThickness)
		If Not IsNothing(WallPlate) Then
			WallPlate.Role = Role
			WallPlate.Portioning = 1
			FinalizeObjectAsCreatedObjectInformaiton(WallPlate, CreatedEntityCollection, Role, RoleNo)
			' A circular mount is a square of side Length with each corner filleted at radius
			' Length/2; for Length 200 the four 100-radius arcs meet and form a circle of diameter
			' 200.
			If m_WallMountType = eWallMountType.eWallMount_Circular Then
				For iRow As Integer = 0 To ThePlatePoints.Count - 1
					Dim RadialFillet As New Modelling.PlateFeatVertFillet(0, iRow, m_dLength / 2)
					RadialFillet.FilletType = 0
					If Not IsNothing(RadialFillet) Then
						FinalizeObjectAsCreatedObjectInformaiton(RadialFillet, CreatedEntityCollection, "Feature", RoleNo)
						WallPlate.AddFeature(RadialFillet)
					End If
				Next
			ElseIf CornerTreatment < 3 Then
				For iRow As Integer = 0 To ThePlatePoints.Count - 1
					Dim CornerFillet As New Modelling.PlateFeatVertFillet(0, iRow, CornerTreatmentValue)
					CornerFillet.FilletType = CornerTreatment
					If Not IsNothing(CornerFillet) Then
						FinalizeObjectAsCreatedObjectInformaiton(CornerFillet, CreatedEntityCollection, "Feature", RoleNo)
						WallPlate.AddFeature(CornerFillet)
					End If
				Next
			End If
			WallPlate.ReprMode = 1
			lRetVal = True
		End If
		Return lRetVal
	End Function
	ReadOnly Property CreatedOrigin As Point3d
		Get
			Return m_Return_Origin
		End Get
	End Property
	ReadOnly Property CreatedXVector As Vector3d
		Get
			Return m_Return_XVector.Normalize
		End Get
	End Property
	ReadOnly Property CreatedYVector As Vector3d
		Get
			Return m_Return_YVector.Normalize
		End Get
	End Property
	ReadOnly Property CreatedZVector As Vector3d
		Get
			' On the plate route this is the input X axis crossed with the input Z axis, because
			' the Z axis was stored as the Y vector.
			Return m_Return_XVector.CrossProduct(m_Return_YVector).Normalize
		End Get
	End Property
	Private Function GetSPScaleBasedOnInunits() As Double

		Dim dblRetScale As Double = 1.0

		' The factors turn a millimetre value into the current insert unit; codes without a case,
		' such as 3, keep the default of 1.0.
		Select Case GetCurrentInsertUnits()
			Case 0	'Unit less
				dblRetScale = 1.0
			Case 1	'Inches
				dblRetScale = 0.0393701
			Case 2	'Feet
				dblRetScale = 0.00328084
			Case 4	'millimeter
				dblRetScale = 1.0
			Case 5	'centimeter
				dblRetScale = 0.1
			Case 6	'meter
				dblRetScale = 0.001
		End Select

		Return dblRetScale
	End Function
	''' <summary>
	''' Returns the outline corners around Origin in XVector/YVector directions; a type without a
	''' case returns Nothing.
	''' </summary>
	Private Function GetPlatePointsWCS(ByVal Origin As Point3d, ByVal Length As Double, ByVal width As Double,
	ByVal XVector As Vector3d, ByVal YVector As Vector3d) As Point3d()

		Dim PlatePoints() As Point3d = Nothing

		Select Case m_WallMountType

			' For Length 100 and width 60 the corners are (50,30), (-50,30), (-50,-30), (50,-30)
			' in local X,Y.
			Case eWallMountType.eWallMount_Rectangular
				ReDim PlatePoints(3)
				PlatePoints(0) = Common.GetPointInDirection(Common.GetPointInDirection(Origin, XVector, Length / 2), YVector, width / 2)
				PlatePoints(1) = Common.GetPointInDirection(PlatePoints(0), XVector, -Length)
				PlatePoints(2) = Common.GetPointInDirection(PlatePoints(1), YVector, -width)
				PlatePoints(3) = Common.GetPointInDirection(PlatePoints(2), XVector, Length)

			' The base lies on the -Y side and the apex is centred at +width/2; for Length 100 and
			' width 60 the corners are (50,-30), (-50,-30), (0,30).
			Case eWallMountType.eWallMount_Triangular
				ReDim PlatePoints(2)
				PlatePoints(0) = Common.GetPointInDirection(Common.GetPointInDirection(Origin, XVector, Length / 2), YVector, -width / 2)
				PlatePoints(1) = Common.GetPointInDirection(PlatePoints(0), XVector, -Length)
				PlatePoints(2) = Common.GetPointInDirection(Common.GetPointInDirection(PlatePoints(1), YVector, width), XVector, Length / 2)

			' Width is ignored here: the square uses Length on both sides so the Length/2 corner
			' fillets close into a circle.
			Case eWallMountType.eWallMount_Circular
				ReDim PlatePoints(3)
				PlatePoints(0) = Common.GetPointInDirection(Common.GetPointInDirection(Origin, XVector, Length / 2), YVector, Length / 2)
				PlatePoints(1) = Common.GetPointInDirection(PlatePoints(0), XVector, -Length)
				PlatePoints(2) = Common.GetPointInDirection(PlatePoints(1), YVector, -Length)
				PlatePoints(3) = Common.GetPointInDirection(PlatePoints(2), XVector, Length)
		End Select

		Return PlatePoints
	End Function
End Class
