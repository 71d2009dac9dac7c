' Stands in for the report engine's ReportDocument (CrystalDecisions.CrystalReports.Engine, not to
' be had). The report file is plain text, one line each:
'   NAME=formula     a formula field and its formula text (a value is a quoted literal, 'text');
'   anything else    a literal line of the report, where {@NAME} shows that formula's value.
' ExportToDisk writes the same form back with the formulas the code set, and the viewer renders it.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports CrystalDecisions.Shared

Namespace CrystalReports.Engine
    ''' <summary>A report loaded from its text file: its lines and its formula fields.</summary>
    Public Class ReportDocument
        Private ReadOnly mv_lstLines As New List(Of String)
        ''' <summary>For each line, its formula field, or Nothing for a literal line.</summary>
        Private ReadOnly mv_lstLineFields As New List(Of FormulaFieldDefinition)
        Private ReadOnly mv_DataDefinition As New DataDefinition

        Public ReadOnly Property IsLoaded As Boolean
            Get
                Return mv_lstLines.Count > 0
            End Get
        End Property

        Public ReadOnly Property DataDefinition As DataDefinition
            Get
                Return mv_DataDefinition
            End Get
        End Property

        ''' <summary>Reads the report file; every NAME= line becomes a formula field.</summary>
        Public Sub Load(ByVal pv_strFileName As String, ByVal pv_OpenMethod As OpenReportMethod)
            mv_lstLines.Clear()
            mv_lstLineFields.Clear()
            mv_DataDefinition.FormulaFields.Clear()
            For Each v_strLine As String In File.ReadAllLines(pv_strFileName, Encoding.UTF8)
                Dim v_Match As Match = Regex.Match(v_strLine, "^([A-Za-z_][A-Za-z0-9_]*)=(.*)$")
                Dim v_Field As FormulaFieldDefinition = Nothing
                If v_Match.Success Then
                    v_Field = New FormulaFieldDefinition(v_Match.Groups(1).Value, v_Match.Groups(2).Value)
                    mv_DataDefinition.FormulaFields.Add(v_Field)
                End If
                mv_lstLines.Add(v_strLine)
                mv_lstLineFields.Add(v_Field)
            Next
        End Sub

        ''' <summary>Writes the report in its file form, each formula field with the text it now has.</summary>
        Public Sub ExportToDisk(ByVal pv_FormatType As ExportFormatType, ByVal pv_strFileName As String)
            Dim v_lstOut As New List(Of String)
            For i As Integer = 0 To mv_lstLines.Count - 1
                v_lstOut.Add(If(mv_lstLineFields(i) Is Nothing, mv_lstLines(i), mv_lstLineFields(i).Name & "=" & mv_lstLineFields(i).Text))
            Next
            File.WriteAllLines(pv_strFileName, v_lstOut, New UTF8Encoding(False))
        End Sub

        ''' <summary>The report as the reader sees it: the literal lines with {@NAME} replaced by values.</summary>
        Friend Function RenderText() As String
            Dim v_sbText As New StringBuilder
            For i As Integer = 0 To mv_lstLines.Count - 1
                If mv_lstLineFields(i) IsNot Nothing Then Continue For
                Dim v_strLine As String = mv_lstLines(i)
                For Each v_Field As FormulaFieldDefinition In mv_DataDefinition.FormulaFields
                    v_strLine = v_strLine.Replace("{@" & v_Field.Name & "}", v_Field.Value)
                Next
                v_sbText.AppendLine(v_strLine)
            Next
            Return v_sbText.ToString()
        End Function
    End Class

    Public Class DataDefinition
        Private ReadOnly mv_FormulaFields As New FormulaFieldDefinitions

        Public ReadOnly Property FormulaFields As FormulaFieldDefinitions
            Get
                Return mv_FormulaFields
            End Get
        End Property
    End Class

    ''' <summary>The report's formula fields, in file order.</summary>
    Public Class FormulaFieldDefinitions
        Private ReadOnly mv_lstFields As New List(Of FormulaFieldDefinition)

        Public ReadOnly Property Count As Integer
            Get
                Return mv_lstFields.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal pv_intIndex As Integer) As FormulaFieldDefinition
            Get
                Return mv_lstFields(pv_intIndex)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of FormulaFieldDefinition)
            Return mv_lstFields.GetEnumerator()
        End Function

        Friend Sub Add(ByVal pv_Field As FormulaFieldDefinition)
            mv_lstFields.Add(pv_Field)
        End Sub

        Friend Sub Clear()
            mv_lstFields.Clear()
        End Sub
    End Class

    ''' <summary>One formula field: its name and its formula text.</summary>
    Public Class FormulaFieldDefinition
        Private ReadOnly mv_strName As String

        Friend Sub New(ByVal pv_strName As String, ByVal pv_strText As String)
            mv_strName = pv_strName
            Text = pv_strText
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mv_strName
            End Get
        End Property

        Public Property Text As String

        ''' <summary>What the formula shows: a quoted literal without its quotes, else the text itself.</summary>
        Friend ReadOnly Property Value As String
            Get
                Dim v_strText As String = Trim(Text)
                If v_strText.Length >= 2 AndAlso v_strText.StartsWith("'") AndAlso v_strText.EndsWith("'") Then
                    Return v_strText.Substring(1, v_strText.Length - 2).Replace("''", "'")
                End If
                Return v_strText
            End Get
        End Property
    End Class
End Namespace
