' Stand-in for the host data processor's EarthSoft.EDP library (not on these machines): the format
' definition, its tables, columns and relations, the package, the error list and the handler base
' class, with the members the VELTEREL handler calls.

Namespace EarthSoft.EDP

    Public Enum EddErrors
        ERR01 = 1
        ERR02
        ERR03
        ERR04
        ERR05
        ERR06
        ERR07
        ERR08
        ERR09
        ERR10
        ERR11
        ERR12
        ERR13
        ERR14
        ERR15
        ERR16
        ERR17
        ERR18
        ERR24 = 24
        ERR50 = 50
        ERR51 = 51
        ERR65 = 65
        ERR66 = 66
        REC_RESULT_DETECTION_LIMIT_NOT_FOUND_SEVERITY = ERR05
        DETECT_FLAG_RESULT_TYPE_MISMATCH = ERR06
        REC_PARENT_KEY_NOT_FOUND_SEVERITY = ERR10
        REC_MIN_LAB_LOGISTICS_NOT_FOUND_SEVERITY = ERR11
        REC_NO_LINK_FIELDS_SEVERITY = ERR18
        REC_MATERIAL_TYPE_WITHOUT_INTERVAL_SEVERITY = ERR24
        CONDDT_CANNOT_BE_NULL = 100
    End Enum

    ''' <summary>One error the checks left on a row: its column (Nothing for the whole row) and code.</summary>
    Public Class EddErrorItem
        Public Row As DataRow
        Public Column As DataColumn
        Public Code As EddErrors
    End Class

    ''' <summary>The current errors of an EDD, and which codes are suppressed.</summary>
    Public Class EddError
        Public Enum ErrorStatus
            active
            suppress
        End Enum

        Public ReadOnly Items As New List(Of EddErrorItem)
        Private ReadOnly _status As New Dictionary(Of EddErrors, ErrorStatus)

        Public Sub SetStatus(ByVal code As EddErrors, ByVal status As ErrorStatus)
            _status(code) = status
        End Sub

        Friend Sub Add(ByVal row As DataRow, ByVal column As DataColumn, ByVal code As EddErrors)
            If _status.ContainsKey(code) AndAlso _status(code) = ErrorStatus.suppress Then Exit Sub
            If Items.Exists(Function(i) i.Row Is row AndAlso i.Column Is column AndAlso i.Code = code) Then Exit Sub
            Items.Add(New EddErrorItem With {.Row = row, .Column = column, .Code = code})
        End Sub

        Friend Sub Remove(ByVal row As DataRow, ByVal column As DataColumn, ByVal code As EddErrors)
            Items.RemoveAll(Function(i) i.Row Is row AndAlso i.Column Is column AndAlso i.Code = code)
        End Sub
    End Class

    Public MustInherit Class EddCustomHandler
        Protected _Err As EddError

        Public Sub New()
            Err = New EddError
        End Sub

        Public Overridable Property Err As EddError
            Get
                Return _Err
            End Get
            Set(value As EddError)
                _Err = value
            End Set
        End Property

        ''' <summary>The host's own text for the codes a handler leaves to it.</summary>
        Public Overridable Function ErrorMessage(ByVal err As EddErrors) As String
            Select Case err
                Case EddErrors.ERR17
                    Return "Qualifier must exist in rt_qualifier."
                Case EddErrors.ERR65
                    Return "Test batch must have a matching test/result."
                Case EddErrors.ERR66
                    Return "Field is required when a related field is populated."
                Case EddErrors.CONDDT_CANNOT_BE_NULL
                    Return "Field cannot be null when its related fields are populated."
            End Select
            Return err.ToString
        End Function

        Public MustOverride Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        Public MustOverride Function Open(ByVal filename As String, ByRef Efd As EddFormatDefinition, Optional ByVal tablename As String = "") As Boolean
        Public MustOverride Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Public MustOverride Sub Grid_ClickCellButton(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Public MustOverride Function PopulatePreSamplingEdd(ByVal Efd As EddFormatDefinition, ByVal Pkg As EddPackage, ByVal TaskCode As String, ByVal FieldOrLab As String) As String

        Public Sub AddError(ByVal row As DataRow, ByVal column As DataColumn, ByVal code As EddErrors)
            Err.Add(row, column, code)
        End Sub

        Public Sub AddError(ByVal row As DataRow, ByVal code As EddErrors)
            Err.Add(row, Nothing, code)
        End Sub

        Public Sub RemoveError(ByVal row As DataRow, ByVal column As DataColumn, ByVal code As EddErrors)
            Err.Remove(row, column, code)
        End Sub

        Public Sub RemoveError(ByVal row As DataRow, ByVal code As EddErrors)
            Err.Remove(row, Nothing, code)
        End Sub
    End Class

    Public Class EddSchema
        Public Id As String
    End Class

    ''' <summary>The EDD format: a DataSet built from a format file (a DataSet schema) and a package.</summary>
    Public Class EddFormatDefinition
        Inherits DataSet

        Public ReadOnly Name As String
        Public ReadOnly Schema As New EddSchema
        Public ReadOnly package As EddPackage

        Public Sub New(ByVal formatFile As String, ByVal package As EddPackage)
            Me.package = package
            Dim format As New DataSet
            format.ReadXmlSchema(formatFile)
            Name = format.DataSetName
            Dim doc As New Xml.XmlDocument
            doc.Load(formatFile)
            Schema.Id = doc.DocumentElement.GetAttribute("id")
            For Each source As DataTable In format.Tables
                Dim table As New EddTable(source.TableName)
                For Each c As DataColumn In source.Columns
                    table.Columns.Add(New EddColumn(c.ColumnName, c.DataType) With {.DefinedLength = c.MaxLength})
                Next
                table.PrimaryKey = source.PrimaryKey.Select(Function(c) table.Columns(c.ColumnName)).ToArray()
                Tables.Add(table)
            Next
            For Each r As DataRelation In format.Relations
                Relations.Add(New EddRelation(r.RelationName, Tables(r.ParentTable.TableName).Columns(r.ParentColumns(0).ColumnName),
                                              Tables(r.ChildTable.TableName).Columns(r.ChildColumns(0).ColumnName)))
            Next
        End Sub

        Public Function GetTable(ByVal name As String) As EddTable
            Return TryCast(Tables(name), EddTable)
        End Function

        Public Function IsCommentRow(ByVal row As DataRow) As Boolean
            Return row(0).ToString.StartsWith("#")
        End Function
    End Class

    Public Class EddTable
        Inherits DataTable

        Public Event AfterDataLoad(ByVal table As EddTable)

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        ''' <summary>Marks the start of a load; the stand-in keeps no state for it.</summary>
        Public Sub InitializeLoad()
        End Sub

        Public Sub FinalizeLoad()
            RaiseEvent AfterDataLoad(Me)
        End Sub
    End Class

    Public Class EddColumn
        Inherits DataColumn

        ''' <summary>The length the format gives the column.</summary>
        Public DefinedLength As Integer
        ''' <summary>The column's lookup values; the stand-in's format defines none.</summary>
        Public Lookup As DataView

        Public Sub New(ByVal name As String, ByVal type As Type)
            MyBase.New(name, type)
        End Sub
    End Class

    ''' <summary>A parent-child relation of the format, without constraints.</summary>
    Public Class EddRelation
        Inherits DataRelation

        Public Sub New(ByVal name As String, ByVal parent As DataColumn, ByVal child As DataColumn)
            MyBase.New(name, parent, child, False)
        End Sub

        Public Function GetParentRow(ByVal row As DataRow) As DataRow
            Return row.GetParentRow(Me)
        End Function

        Public Function GetChildRows(ByVal row As DataRow) As DataRow()
            Return row.GetChildRows(Me)
        End Function
    End Class

    ''' <summary>The reference data a format checks against: with a connection, the database's
    ''' rt_company, rt_sample_type and rt_qualifier.</summary>
    Public Class EddPackage
        Inherits DataSet

        Public ReadOnly Connection As EarthSoft.Common.Data.Connection

        Public Sub New(ByVal connection As EarthSoft.Common.Data.Connection)
            Me.Connection = connection
            If connection Is Nothing Then Exit Sub
            For Each name In {"rt_company", "rt_sample_type", "rt_qualifier"}
                connection.Fill(Me, name, New EarthSoft.Common.Data.SafeSqlString("select * from " & name))
            Next
            Tables("rt_sample_type").PrimaryKey = {Tables("rt_sample_type").Columns("sample_type_code")}
            Tables("rt_qualifier").PrimaryKey = {Tables("rt_qualifier").Columns("qualifier")}
        End Sub
    End Class

End Namespace
