' Stand-in for the spreadsheet program that the export command starts late bound with
' CreateObject("Excel.Application"): a plain stand-in with workbooks, sheets and cells in memory.
' A workbook file is tab-separated text: each sheet starts with a line "[<sheet name>]" and
' holds one line per row, its cells separated by tabs (in a cell \t, \n and \\ stand for a tab,
' a line break and a backslash). SaveAs writes every sheet so; Open reads it back (lines before
' the first sheet line belong to "Sheet1"). Run does not run the macro and says so on the
' console. What a user would see is written on the console when the program using it ends: each
' workbook still open in a visible application, as a file is written.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Excel

    ''' <summary>The program: its workbooks, visibility and macros.</summary>
    <ProgId("Excel.Application")>
    Public Class Application
        Private Shared ReadOnly s_started As New List(Of Application)
        Private ReadOnly m_workbooks As New Workbooks

        Public Sub New()
            SyncLock s_started
                If s_started.Count = 0 Then AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf ShowOpenWorkbooks
                s_started.Add(Me)
            End SyncLock
        End Sub

        ''' <summary>Writes down each workbook still open in a visible application: its name, then
        ''' its sheets as a workbook file holds them.</summary>
        Private Shared Sub ShowOpenWorkbooks(ByVal sender As Object, ByVal e As EventArgs)
            For Each app As Application In s_started.Where(Function(a) a.Visible)
                For Each wbk As Workbook In app.m_workbooks.Items
                    Console.WriteLine("Excel workbook " & wbk.Name & ":")
                    Console.Write(wbk.Text())
                Next
            Next
        End Sub

        ''' <summary>Kept as plain state: nothing is drawn.</summary>
        Public Property Visible As Boolean

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return m_workbooks
            End Get
        End Property

        ''' <summary>Macros are not run here: writes that on the console and returns Nothing.</summary>
        Public Function Run(ByVal Macro As Object) As Object
            Console.WriteLine("Excel stand-in: macro """ & CStr(Macro) & """ not run (macros are not run here)")
            Return Nothing
        End Function
    End Class

    Public Class Workbooks
        Friend ReadOnly Items As New List(Of Workbook)

        ''' <summary>A new workbook with one empty sheet, Sheet1.</summary>
        Public Function Add() As Workbook
            Dim wbk As New Workbook With {.Name = "Book" & (Items.Count + 1)}
            wbk.AddSheet("Sheet1")
            Items.Add(wbk)
            Return wbk
        End Function

        ''' <summary>Opens a workbook file (tab-separated text, see the top of this file).</summary>
        Public Function Open(ByVal Filename As String) As Workbook
            Dim wbk As New Workbook
            Dim sheet As Worksheet = Nothing
            For Each line As String In File.ReadAllLines(Filename)
                If line.StartsWith("[") AndAlso line.EndsWith("]") AndAlso Not line.Contains(vbTab) Then
                    sheet = wbk.AddSheet(line.Substring(1, line.Length - 2))
                    Continue For
                End If
                If sheet Is Nothing Then sheet = wbk.AddSheet("Sheet1")
                sheet.AddLine(line)
            Next
            If sheet Is Nothing Then wbk.AddSheet("Sheet1")
            wbk.Name = Path.GetFileName(Filename)
            Items.Add(wbk)
            Return wbk
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly m_sheets As New List(Of Worksheet)

        ''' <summary>The workbook's file name, or Book&lt;n&gt; while it has none.</summary>
        Friend Property Name As String

        Friend Function AddSheet(ByVal sName As String) As Worksheet
            Dim wks As New Worksheet With {.Name = sName}
            m_sheets.Add(wks)
            Return wks
        End Function

        ''' <summary>A sheet by name or by number (from 1); a missing one throws as the program does.</summary>
        Public ReadOnly Property Sheets(ByVal Index As Object) As Worksheet
            Get
                Dim wks As Worksheet
                If TypeOf Index Is String Then
                    wks = m_sheets.FirstOrDefault(Function(w) String.Equals(w.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Else
                    Dim n As Integer = CInt(Index)
                    wks = If(n >= 1 AndAlso n <= m_sheets.Count, m_sheets(n - 1), Nothing)
                End If
                If wks Is Nothing Then Throw New COMException("Subscript out of range: no sheet " & CStr(Index))
                Return wks
            End Get
        End Property

        ''' <summary>Writes every sheet to the file as tab-separated text.</summary>
        Public Sub SaveAs(ByVal Filename As Object)
            File.WriteAllText(CStr(Filename), Text())
            Name = Path.GetFileName(CStr(Filename))
        End Sub

        ''' <summary>Every sheet as tab-separated text, as a workbook file holds it.</summary>
        Friend Function Text() As String
            Dim sb As New StringBuilder
            For Each wks As Worksheet In m_sheets
                sb.Append("[").Append(wks.Name).Append("]").Append(vbLf)
                wks.WriteTo(sb)
            Next
            Return sb.ToString()
        End Function
    End Class

    Public Class Worksheet
        Private ReadOnly m_cells As New Dictionary(Of Long, Range)
        Private m_lines As Integer

        Public Property Name As String = ""

        ''' <summary>The cell at a row and column (both from 1).</summary>
        Public ReadOnly Property Cells(ByVal RowIndex As Object, ByVal ColumnIndex As Object) As Range
            Get
                Dim r As Integer = CInt(RowIndex), c As Integer = CInt(ColumnIndex)
                If r < 1 OrElse c < 1 Then Throw New COMException("Cell index out of range: " & r & ", " & c)
                Dim key As Long = (CLng(r) << 32) Or c
                Dim cell As Range = Nothing
                If Not m_cells.TryGetValue(key, cell) Then
                    cell = New Range(r, c)
                    m_cells(key) = cell
                End If
                Return cell
            End Get
        End Property

        Friend Sub AddLine(ByVal line As String)
            m_lines += 1
            Dim parts As String() = line.Split(ControlChars.Tab)
            For c As Integer = 0 To parts.Length - 1
                If parts(c) <> "" Then Cells(m_lines, c + 1).Value = Unescape(parts(c))
            Next
        End Sub

        Friend Sub WriteTo(ByVal sb As StringBuilder)
            Dim used As List(Of Range) = m_cells.Values.Where(Function(x) x.Value IsNot Nothing AndAlso CStr(x.Value) <> "").ToList()
            If used.Count = 0 Then Return
            Dim nRows As Integer = used.Max(Function(x) x.Row)
            Dim nCols As Integer = used.Max(Function(x) x.Column)
            For r As Integer = 1 To nRows
                Dim cells As New List(Of String)
                For c As Integer = 1 To nCols
                    Dim cell As Range = Nothing
                    m_cells.TryGetValue((CLng(r) << 32) Or c, cell)
                    cells.Add(If(cell Is Nothing OrElse cell.Value Is Nothing, "", Escape(CStr(cell.Value))))
                Next
                sb.Append(String.Join(vbTab, cells)).Append(vbLf)
            Next
        End Sub

        Private Shared Function Escape(ByVal s As String) As String
            Return s.Replace("\", "\\").Replace(vbTab, "\t").Replace(vbCr, "").Replace(vbLf, "\n")
        End Function

        Private Shared Function Unescape(ByVal s As String) As String
            Dim sb As New StringBuilder
            Dim i As Integer = 0
            Do While i < s.Length
                If s(i) = "\"c AndAlso i + 1 < s.Length Then
                    Select Case s(i + 1)
                        Case "t"c : sb.Append(vbTab) : i += 2 : Continue Do
                        Case "n"c : sb.Append(vbLf) : i += 2 : Continue Do
                        Case "\"c : sb.Append("\"c) : i += 2 : Continue Do
                    End Select
                End If
                sb.Append(s(i))
                i += 1
            Loop
            Return sb.ToString()
        End Function
    End Class

    ''' <summary>One cell: its place and value.</summary>
    Public Class Range
        Friend ReadOnly Row As Integer
        Friend ReadOnly Column As Integer

        Friend Sub New(ByVal nRow As Integer, ByVal nColumn As Integer)
            Row = nRow
            Column = nColumn
        End Sub

        Public Property Value As Object
    End Class

End Namespace
