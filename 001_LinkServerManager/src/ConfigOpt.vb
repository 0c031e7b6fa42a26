Imports System.IO

Public Class ConfigOpt
    ''' <summary>
    ''' Shared by every member except ConfigFileName, so Initialize must run before any of them or
    ''' they fail on a null DataSet.
    ''' </summary>
    Private Shared DSoptions As DataSet
    Private Shared mConfigFileName As String

    Public Shared ReadOnly Property ConfigFileName() As String
        Get
            Return mConfigFileName
        End Get
    End Property
    ''' <summary>
    ''' Every setting, one row each with the columns Name and Value.
    ''' </summary>
    Public Shared ReadOnly Property Options() As DataTable
        Get
            Return DSoptions.Tables("ConfigValues")
        End Get
    End Property
    Public Shared Sub Initialize(ByVal ConfigFile As String)
        mConfigFileName = ConfigFile
        DSoptions = New DataSet("ConfigOpt")
        ' A missing file leaves the DataSet without tables, so NewData below builds the empty
        ' ConfigValues table.
        If File.Exists(ConfigFile) Then
            ' A damaged file is not replaced by an empty set: the caller gets the error.
            DSoptions.ReadXml(ConfigFile)
        End If
        If DSoptions.Tables.Count = 0 Then
            NewData()
        End If
    End Sub

    Public Shared Sub Reload()
        ' Rows changed since the last Store are discarded, because the DataSet is rebuilt from
        ' whatever is on disk.
        DSoptions = Nothing
        Initialize(mConfigFileName)
    End Sub

    ''' <summary>
    ''' Both columns are mapped as attributes, so WriteXml writes each setting as one element with
    ''' Name and Value attributes, and ReadXml of that file rebuilds the same table.
    ''' </summary>
    Private Shared Sub NewData()
        Dim DTValues As New DataTable("ConfigValues")
        DTValues.Columns.Add("Name", Type.GetType("System.String"))
        DTValues.Columns.Add("Value", Type.GetType("System.String"))
        DTValues.Columns("Name").ColumnMapping = MappingType.Attribute
        DTValues.Columns("Value").ColumnMapping = MappingType.Attribute
        DSoptions.Tables.Add(DTValues)
    End Sub

    Public Shared Sub Store()
        Store(mConfigFileName)
    End Sub
    Public Shared Sub Store(ByVal ConfigFile As String)
        ' Later calls to Store() and Reload use this new path.
        mConfigFileName = ConfigFile
        DSoptions.WriteXml(ConfigFile)
    End Sub

    Public Shared Function GetOption(ByVal Name As String, Optional ByVal DefaultValue As String = "") As String
        Dim viewtable As DataView = DSoptions.Tables("ConfigValues").DefaultView
        ' Quotes are doubled for the filter syntax, so a name like O'Brien becomes
        ' Name='O''Brien'; the filter stays set on the table's DefaultView after the call.
        viewtable.RowFilter = "Name='" + Replace(Name, "'", "''") + "'"
        If viewtable.Count > 0 Then
            ' Column index 1 is Value, as added by NewData; with duplicate names the first row in
            ' the view wins.
            Return CStr(viewtable(0).Item(1))
        End If
        Return DefaultValue
    End Function

    Public Shared Sub SetOption(ByVal Name As String, ByVal Value As String)
        Dim viewtable As DataView = DSoptions.Tables("ConfigValues").DefaultView
        viewtable.RowFilter = "Name='" + Replace(Name, "'", "''") + "'"
        ' Updates the first matching row in place, otherwise appends a new Name/Value row.
        If viewtable.Count > 0 Then
            viewtable(0).Item(1) = Value
        Else
            Dim DRValues As DataRow = DSoptions.Tables("ConfigValues").NewRow
            DRValues("Name") = Name
            DRValues("Value") = Value
            DSoptions.Tables("ConfigValues").Rows.Add(DRValues)
        End If
    End Sub
End Class
