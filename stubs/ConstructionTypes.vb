' Stand-in for the steel CAD host's joint interfaces (IRule, IJoint, the dialog builder) and for the
' host's side of them: a joint that keeps its inputs and created objects, and a page builder that
' keeps each dialog page and its controls.
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.DotNetRoots.Units

Namespace Autodesk.AdvanceSteel.ConstructionTypes

    ''' <summary>
    ''' HostRuleUIBuilder keeps each control on the page whose index BuildRulePage returned,
    ''' counting from 0 in the order pages are built, and keeps none of the page kind, bitmap, value
    ''' type or unit arguments. HostJoint takes the new created list as its own, and when replace is
    ''' set it drops from the database each earlier object that the new list does not hold.
    ''' </summary>
    Public Interface IUI
    End Interface

    Public Interface IRule
        Sub Query(UI As IUI)
        Sub Save(Filer As IFiler)
        Sub Load(Filer As IFiler)
        Sub GetRulePages(Builder As IRuleUIBuilder)
        Sub CreateObjects()
        Function GetTableName() As String
    End Interface

    Public Interface IJoint
        ReadOnly Property InputObjects As IEnumerable(Of FilerObject)
        Sub SetInputObjects(objects As IEnumerable(Of FilerObject), flags As Integer())
        Sub SetCreatedObjects(objects As List(Of CreatedObjectInformation), replace As Boolean)
    End Interface

    ''' <summary>Attribute numbers of a created object; the joint names them by number.</summary>
    Public Enum eObjectsAttribute
        kNone = 0
    End Enum

    Public Class CreatedObjectInformation
        Public Property CreatedObject As FilerObject
        Public Property JointTransferId As String
        Public Property Attributes As eObjectsAttribute()
    End Class

    Public Interface IRuleUIBuilder
        Enum eSheetDimension
            kLarge
        End Enum

        Enum eSelectorType
            kProfile
            kWeldType
        End Enum

        Property SheetPromptId As Integer
        Property FirstPageBitmapIdx As Integer
        Property SheetDimension As eSheetDimension
        Function BuildRulePage(titleId As Integer, pageKind As Integer, bitmapId As Integer) As Integer
        Sub AddSelector(page As Integer, selectorType As eSelectorType, label As String, name As String, options As String())
        Sub AddTextBox(page As Integer, label As String, name As String, valueType As Type)
        Sub AddTextBox(page As Integer, label As String, name As String, valueType As Type, unitType As Unit.eUnitType)
        Sub AddCheckBox(page As Integer, label As String, name As String)
        Sub AddSelectorCustom(page As Integer, label As String, name As String, tableName As String)
        Sub AddAnchorSelector(page As Integer, label As String, typeName As String, gradeName As String, diaName As String, assemblyName As String, lengthName As String)
    End Interface

    ''' <summary>The host's joint object: the rule's inputs and what the rule created.</summary>
    Public Class HostJoint
        Inherits FilerObject
        Implements IJoint

        Private m_Inputs As New List(Of FilerObject)
        Private m_Created As New List(Of CreatedObjectInformation)

        Public ReadOnly Property InputObjects As IEnumerable(Of FilerObject) Implements IJoint.InputObjects
            Get
                Return m_Inputs
            End Get
        End Property

        Public ReadOnly Property CreatedObjects As List(Of CreatedObjectInformation)
            Get
                Return m_Created
            End Get
        End Property

        Public Sub SetInputObjects(objects As IEnumerable(Of FilerObject), flags As Integer()) Implements IJoint.SetInputObjects
            m_Inputs = objects.ToList()
        End Sub

        ''' <summary>Keeps the new objects; with replace, the earlier ones leave the model.</summary>
        Public Sub SetCreatedObjects(objects As List(Of CreatedObjectInformation), replace As Boolean) Implements IJoint.SetCreatedObjects
            If replace Then
                For Each earlier In m_Created
                    If Not objects.Any(Function(o) o.CreatedObject Is earlier.CreatedObject) Then DatabaseManager.Drop(earlier.CreatedObject)
                Next
            End If
            m_Created = objects
        End Sub
    End Class

    ''' <summary>The host's dialog builder: keeps each page with its title id and its controls.</summary>
    Public Class HostRuleUIBuilder
        Implements IRuleUIBuilder

        Public Class Page
            Public Property TitleId As Integer
            Public ReadOnly Property Controls As New List(Of Control)
        End Class

        ''' <summary>One control: Kind is Profile, WeldType, TextBox, CheckBox, Custom or Anchor.</summary>
        Public Class Control
            Public Property Kind As String
            Public Property Label As String
            Public Property Name As String
            Public Property Table As String
            Public Property Options As String()
        End Class

        Public ReadOnly Property Pages As New List(Of Page)
        Public Property SheetPromptId As Integer Implements IRuleUIBuilder.SheetPromptId
        Public Property FirstPageBitmapIdx As Integer Implements IRuleUIBuilder.FirstPageBitmapIdx
        Public Property SheetDimension As IRuleUIBuilder.eSheetDimension Implements IRuleUIBuilder.SheetDimension

        Public Function BuildRulePage(titleId As Integer, pageKind As Integer, bitmapId As Integer) As Integer Implements IRuleUIBuilder.BuildRulePage
            Pages.Add(New Page With {.TitleId = titleId})
            Return Pages.Count - 1
        End Function

        Private Sub Add(page As Integer, kind As String, label As String, name As String, Optional table As String = Nothing, Optional options As String() = Nothing)
            Pages(page).Controls.Add(New Control With {.Kind = kind, .Label = label, .Name = name, .Table = table, .Options = options})
        End Sub

        Public Sub AddSelector(page As Integer, selectorType As IRuleUIBuilder.eSelectorType, label As String, name As String, options As String()) Implements IRuleUIBuilder.AddSelector
            Add(page, If(selectorType = IRuleUIBuilder.eSelectorType.kProfile, "Profile", "WeldType"), label, name, options:=options)
        End Sub

        Public Sub AddTextBox(page As Integer, label As String, name As String, valueType As Type) Implements IRuleUIBuilder.AddTextBox
            Add(page, "TextBox", label, name)
        End Sub

        Public Sub AddTextBox(page As Integer, label As String, name As String, valueType As Type, unitType As Unit.eUnitType) Implements IRuleUIBuilder.AddTextBox
            Add(page, "TextBox", label, name)
        End Sub

        Public Sub AddCheckBox(page As Integer, label As String, name As String) Implements IRuleUIBuilder.AddCheckBox
            Add(page, "CheckBox", label, name)
        End Sub

        Public Sub AddSelectorCustom(page As Integer, label As String, name As String, tableName As String) Implements IRuleUIBuilder.AddSelectorCustom
            Add(page, "Custom", label, name, tableName)
        End Sub

        ''' <summary>One Anchor control for each of the five item names.</summary>
        Public Sub AddAnchorSelector(page As Integer, label As String, typeName As String, gradeName As String, diaName As String, assemblyName As String, lengthName As String) Implements IRuleUIBuilder.AddAnchorSelector
            For Each name In {typeName, gradeName, diaName, assemblyName, lengthName}
                Add(page, "Anchor", label, name)
            Next
        End Sub
    End Class

End Namespace
