' Stand-in for the ERP desktop client (boUIExt.Application): an in-process client with no window that
' keeps its forms in memory, opens them from their XML views and keeps the company's data in SQLite.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace boUIExt

    Public Class Application
        Friend ReadOnly Db As SqliteConnection
        Friend ReadOnly Registry As New Dictionary(Of String, List(Of Type))
        Public ReadOnly Property Forms As Forms
        ''' <summary>The last text shown on the status bar.</summary>
        Public Property StatusBarMessage As String = ""
        ''' <summary>Where the views TYPE.xml are read from.</summary>
        Public Property ViewFolder As String = Path.Combine(AppContext.BaseDirectory, "Forms")

        Private Sub New(companyDb As String)
            Db = New SqliteConnection("Data Source=" & companyDb)
            Db.Open()
            Forms = New Forms(Me)
            ' The client's own item master table.
            Execute("create table if not exists OITM (ItemCode text not null primary key, ItemName text)")
        End Sub

        ''' <summary>Opens the company database at that path, creating it when new; the client session.</summary>
        Public Shared Function Connect(companyDb As String) As Application
            Return New Application(companyDb)
        End Function

        ''' <summary>Registers a form class for a form type: one instance per form of that type.</summary>
        Public Sub RegisterForm(formType As String, formClass As Type)
            If Not Registry.ContainsKey(formType) Then Registry(formType) = New List(Of Type)
            Registry(formType).Add(formClass)
        End Sub

        Public Function CreateObject(type As BoCreatableObjectType) As Object
            Return New FormCreationParams()
        End Function

        Public Sub SetStatusBarMessage(text As String, Optional time As BoMessageTime = BoMessageTime.bmt_Short, Optional isError As Boolean = True)
            StatusBarMessage = text
        End Sub

        Public Sub Execute(sql As String, ParamArray args As Object())
            Using cmd = Command(sql, args)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>The SQL read as the client's database reads it: isnull is ifnull, and a number run into a keyword ends before it.</summary>
        Friend Function Command(sql As String, args As Object()) As SqliteCommand
            Dim cmd = Db.CreateCommand()
            sql = Regex.Replace(sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
            cmd.CommandText = Regex.Replace(sql, "\b(\d+)(union|from|where|order|and|or)\b", "$1 $2", RegexOptions.IgnoreCase)
            For i = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
            Next
            Return cmd
        End Function

        Friend Function Query(sql As String, ParamArray args As Object()) As QueryResult
            Dim result As New QueryResult
            Using cmd = Command(sql, args), reader = cmd.ExecuteReader()
                For c = 0 To reader.FieldCount - 1
                    result.Columns.Add(reader.GetName(c))
                Next
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As String
                    For c = 0 To reader.FieldCount - 1
                        row(c) = If(reader.IsDBNull(c), "", Convert.ToString(reader.GetValue(c), CultureInfo.InvariantCulture))
                    Next
                    result.Rows.Add(row)
                End While
            End Using
            Return result
        End Function

        Friend Function View(formType As String) As XElement
            Return XElement.Load(Path.Combine(ViewFolder, formType & ".xml"))
        End Function

        ''' <summary>The list SQL that a view gives for a code that is no table.</summary>
        Friend Function ListSql(code As String) As String
            For Each file In Directory.GetFiles(ViewFolder, "*.xml")
                For Each l In XElement.Load(file).Elements("list")
                    If l.@code = code Then Return l.@sql
                Next
            Next
            Return Nothing
        End Function
    End Class

    Friend Class QueryResult
        Public ReadOnly Columns As New List(Of String)
        Public ReadOnly Rows As New List(Of String())
    End Class

    Public Class Forms
        Private ReadOnly App As Application
        Friend ReadOnly Open As New List(Of Form)
        Public Property ActiveForm As Form

        Friend Sub New(app As Application)
            Me.App = app
        End Sub

        ''' <summary>Builds the form from its view, raises On_Form_Create before and after, and makes it the active form.</summary>
        Public Function AddEx(params As FormCreationParams) As Form
            Dim form As New Form(App, params, ActiveForm)
            Open.Add(form)
            ActiveForm = form
            form.Create()
            Return form
        End Function
    End Class

    Public Class FormCreationParams
        Public Property FormType As String
        Public Property Modal As Boolean
        Public Property UniqueID As String
        Public ReadOnly Property Params As New Params
    End Class

    Public Class Params
        Private ReadOnly List As New List(Of Param)

        Public Sub Add(name As String, value As Object, Optional permission As BoParamPermission = BoParamPermission.pp_ReadWrite)
            List.Add(New Param With {.Name = name, .Value = value})
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>By position or by name; a name not passed gives an empty parameter.</summary>
        Default Public ReadOnly Property Item(key As Object) As Param
            Get
                If TypeOf key Is String Then Return If(List.Find(Function(p) p.Name = key), New Param With {.Name = key})
                Return List(key)
            End Get
        End Property
    End Class

    Public Class Param
        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class BusinessObjectInfo
        Public Property BeforeAction As Boolean
        Public Property FormUID As String
    End Class

    Public Class ItemEvent
        Public Property BeforeAction As Boolean
        Public Property FormUID As String
        Public Property ItemUID As String
        Public Property ColUID As String
        Public Property Row As Integer
        Public Property ItemChanged As Boolean
    End Class

    Public Class ChooseFromListEvent
        Inherits ItemEvent
        Public Property ChooseFromList As ChooseFromList
        Public Property SelectedForm As Form
        Public Property SelectedObjects As DataTable
        Public Property AffectsRowCount As Integer
    End Class

    Public Class ChooseFromListCreationParams
        Public Property UniqueID As String
        Public Property ObjectType As String
        Public Property Parent As Object
        Public Property MultiSelection As Boolean

        Public Shared Function GetCreationParams() As ChooseFromListCreationParams
            Return New ChooseFromListCreationParams
        End Function
    End Class

    Public Class ChooseFromList
        Public Property UniqueID As String
        Public Property Code As String
        Public Property MultiSelection As Boolean
        Public Property DefaultFilter As String
        Public Property ReturnType As BoCFLReturnType
        ''' <summary>The list's SQL, set by a handler before the list opens.</summary>
        Public Property FullSQL As String
        Public ReadOnly Property FillRelations As New FillRelations
        Public ReadOnly Property ParamRelations As New List(Of ParamRelation)
    End Class

    ''' <summary>A list column copied into an item ($[$Item.0.0]) or into a matrix column of the list's own matrix.</summary>
    Public Class FillRelation
        Public Property FieldName As String
        Public Property Target As String
    End Class

    Public Class FillRelations
        Inherits List(Of FillRelation)

        Public Overloads Sub Add(fieldName As String, columnName As String, value As String, Optional fillEmpty As String = "", Optional addFieldName As String = "", Optional editable As Boolean = False)
            MyBase.Add(New FillRelation With {.FieldName = fieldName, .Target = SourceItem(value)})
        End Sub

        ''' <summary>The item of a source such as $[$QcPlan.0.0].</summary>
        Friend Shared Function SourceItem(value As String) As String
            Return value.Replace("$[$", "").Split("."c)(0)
        End Function
    End Class

    Public Class ParamRelation
        Public Property ParamName As String
        Public Property ParamDescription As String
        Public Property ParamType As BoSQLParamType
        ''' <summary>Where the value comes from, such as $[$QcCode.0.0].</summary>
        Public Property Source As String
        Public Property Value As String

        Public Sub New(name As String, description As String, type As BoSQLParamType, source As String)
            ParamName = name
            ParamDescription = description
            ParamType = type
            Me.Source = source
        End Sub
    End Class

    ''' <summary>A system menu linked to a form; nothing in the stand-in raises it.</summary>
    Public Class MenuItem
        Public Property UID As String
    End Class

    Public Enum BoFormMode
        fm_FIND_MODE = 0
        fm_OK_MODE = 1
        fm_UPDATE_MODE = 2
        fm_ADD_MODE = 3
        fm_VIEW_MODE = 4
        fm_EDIT_MODE = 5
    End Enum

    <Flags>
    Public Enum BoAutoFormMode
        afm_All = -1
        afm_Ok = 1
        afm_Add = 2
        afm_Find = 4
        afm_View = 8
    End Enum

    Public Enum BoAutoManagedAttr
        ama_Editable = 1
    End Enum

    Public Enum BoModeVisualBehavior
        mvb_False = 0
        mvb_True = 1
    End Enum

    Public Enum BoMatrixSelect
        ms_None
        ms_Single
        ms_Auto
    End Enum

    Public Enum BoOrderType
        ot_RowOrder
    End Enum

    Public Enum BoCellClickType
        ct_Regular
    End Enum

    Public Enum BoModifiersEnum
        mt_None
    End Enum

    Public Enum BoStatusBarMessageType
        smt_Warning
        smt_Error
        smt_Success
    End Enum

    Public Enum BoMessageTime
        bmt_Short
        bmt_Medium
        bmt_Long
    End Enum

    Public Enum BoFormItemTypes
        it_BUTTON
    End Enum

    Public Enum BoCreatableObjectType
        cot_FormCreationParams
    End Enum

    Public Enum BoParamPermission
        pp_ReadWrite
        pp_Controllable
        bopp_ReadWrite = pp_ReadWrite
    End Enum

    Public Enum BoCFLReturnType
        bo_Values
    End Enum

    Public Enum BoSQLParamType
        bo_spt_QString
    End Enum

End Namespace
