''' <summary>
''' Typed tables for the action log (ActionStatus), the special folders list (SpecFolder) and the
''' parts of a split file (JustFiles). Each table makes typed rows, so rows added through
''' Rows.Add can be cast to their row class.
''' </summary>
Public Class HelperTables
    Public Class ActionStatusDataTable
        Inherits Data.DataTable
        Public Sub New()
            MyBase.New("ActionStatus")
            Columns.Add("Icon", GetType(Byte()))
            Columns.Add("SourceFile", GetType(String))
            Columns.Add("TargetFile", GetType(String))
            Columns.Add("FileName", GetType(String))
            Columns.Add("Status", GetType(String))
        End Sub
        Public Function NewActionStatusRow() As ActionStatusRow
            Return CType(NewRow(), ActionStatusRow)
        End Function
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Data.DataRowBuilder) As Data.DataRow
            Return New ActionStatusRow(builder)
        End Function
        Protected Overrides Function GetRowType() As Type
            Return GetType(ActionStatusRow)
        End Function
    End Class

    Public Class ActionStatusRow
        Inherits Data.DataRow
        Friend Sub New(ByVal builder As Data.DataRowBuilder)
            MyBase.New(builder)
        End Sub
        Public Property Icon As Byte()
            Get
                Return CType(Me("Icon"), Byte())
            End Get
            Set(ByVal value As Byte())
                Me("Icon") = value
            End Set
        End Property
        Public Property SourceFile As String
            Get
                Return CStr(Me("SourceFile"))
            End Get
            Set(ByVal value As String)
                Me("SourceFile") = value
            End Set
        End Property
        Public Property TargetFile As String
            Get
                Return CStr(Me("TargetFile"))
            End Get
            Set(ByVal value As String)
                Me("TargetFile") = value
            End Set
        End Property
        Public Property FileName As String
            Get
                Return CStr(Me("FileName"))
            End Get
            Set(ByVal value As String)
                Me("FileName") = value
            End Set
        End Property
        Public Property Status As String
            Get
                Return CStr(Me("Status"))
            End Get
            Set(ByVal value As String)
                Me("Status") = value
            End Set
        End Property
    End Class

    Public Class SpecFolderDataTable
        Inherits Data.DataTable
        Public Sub New()
            MyBase.New("SpecFolder")
            Columns.Add("Icon", GetType(Byte()))
            Columns.Add("DisplayName", GetType(String))
            Columns.Add("Path", GetType(String))
            Columns.Add("CSIDL", GetType(Integer))
            Columns.Add("GUID", GetType(Guid))
        End Sub
        Public Function NewSpecFolderRow() As SpecFolderRow
            Return CType(NewRow(), SpecFolderRow)
        End Function
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Data.DataRowBuilder) As Data.DataRow
            Return New SpecFolderRow(builder)
        End Function
        Protected Overrides Function GetRowType() As Type
            Return GetType(SpecFolderRow)
        End Function
    End Class

    Public Class SpecFolderRow
        Inherits Data.DataRow
        Friend Sub New(ByVal builder As Data.DataRowBuilder)
            MyBase.New(builder)
        End Sub
        Public Property Icon As Byte()
            Get
                Return CType(Me("Icon"), Byte())
            End Get
            Set(ByVal value As Byte())
                Me("Icon") = value
            End Set
        End Property
        Public Property DisplayName As String
            Get
                Return CStr(Me("DisplayName"))
            End Get
            Set(ByVal value As String)
                Me("DisplayName") = value
            End Set
        End Property
        Public Property Path As String
            Get
                Return CStr(Me("Path"))
            End Get
            Set(ByVal value As String)
                Me("Path") = value
            End Set
        End Property
        ''' <summary>
        ''' The SystemCommons.CSIDL number of the folder; unset for rows not built from a CSIDL.
        ''' </summary>
        Public Property CSIDL As Integer
            Get
                Return CInt(Me("CSIDL"))
            End Get
            Set(ByVal value As Integer)
                Me("CSIDL") = value
            End Set
        End Property
        Public Property GUID As Guid
            Get
                Return CType(Me("GUID"), Guid)
            End Get
            Set(ByVal value As Guid)
                Me("GUID") = value
            End Set
        End Property
    End Class

    Public Class JustFilesDataTable
        Inherits Data.DataTable
        Public Sub New()
            MyBase.New("JustFiles")
            Columns.Add("Location", GetType(String))
        End Sub
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Data.DataRowBuilder) As Data.DataRow
            Return New JustFilesRow(builder)
        End Function
        Protected Overrides Function GetRowType() As Type
            Return GetType(JustFilesRow)
        End Function
    End Class

    Public Class JustFilesRow
        Inherits Data.DataRow
        Friend Sub New(ByVal builder As Data.DataRowBuilder)
            MyBase.New(builder)
        End Sub
        Public Property Location As String
            Get
                Return CStr(Me("Location"))
            End Get
            Set(ByVal value As String)
                Me("Location") = value
            End Set
        End Property
    End Class
End Class
