' Stand-in for the Windows-only OLE DB provider "Microsoft.Jet.OLEDB.4.0" with "Extended Properties=dBASE IV",
' used where System.Data.OleDb cannot run. Data Source is a folder and each .dbf file in it is a table
' (a # in a table name stands for the dot, a name with no extension means NAME.dbf, file names match without
' regard to case). It reads dBASE III/IV tables and their .dbt memos, and understands only the statements that
' EnviaCorreoSQL sends: SELECT * | columns FROM t [WHERE ...] and UPDATE t SET col = value, ... [WHERE ...],
' where the conditions, joined by AND, are col = 'text', col = ? or col IN ('a', 'b', ...).
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Folder As String

        Public Sub New(connectionString As String)
            Folder = Regex.Match(connectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value.Trim()
        End Sub

        Public Sub Open()
            If Not Directory.Exists(Folder) Then Throw New IOException("No existe la carpeta " & Folder)
        End Sub

        ' Nothing stays open between statements.
        Public Sub Close()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of Object)

        Public Sub AddWithValue(name As String, value As Object)
            Add(value)
        End Sub
    End Class

    Public Class OleDbCommand
        Public Property Connection As OleDbConnection
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Function ExecuteReader() As OleDbDataReader
            Dim m = Regex.Match(CommandText, "^\s*select\s+(.+?)\s+from\s+(\S+)(?:\s+where\s+(.+))?\s*$", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New NotSupportedException(CommandText)
            Dim table As New DbfTable(Connection.Folder, m.Groups(2).Value)
            Dim columns = If(m.Groups(1).Value.Trim() = "*", table.Names.ToArray(), Regex.Split(m.Groups(1).Value.Trim(), "\s*,\s*"))
            Dim rows As New List(Of Dictionary(Of String, Object))
            For Each record In table.Matching(m.Groups(3).Value, New Queue(Of Object)(Parameters))
                Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For Each column In columns
                    row(column) = table.Value(record, column)
                Next
                rows.Add(row)
            Next
            Return New OleDbDataReader(rows)
        End Function

        Public Function ExecuteNonQuery() As Integer
            Dim m = Regex.Match(CommandText, "^\s*update\s+(\S+)\s+set\s+(.+?)(?:\s+where\s+(.+))?\s*$", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New NotSupportedException(CommandText)
            Dim table As New DbfTable(Connection.Folder, m.Groups(1).Value)
            Dim values = New Queue(Of Object)(Parameters)
            Dim assignments As New List(Of KeyValuePair(Of String, Object))
            For Each assignment In Regex.Split(m.Groups(2).Value, "\s*,\s*")
                Dim parts = Regex.Match(assignment, "^\s*(\w+)\s*=\s*(.+?)\s*$")
                assignments.Add(New KeyValuePair(Of String, Object)(parts.Groups(1).Value, Operand(parts.Groups(2).Value, values)))
            Next
            Dim records = table.Matching(m.Groups(3).Value, values)
            For Each record In records
                For Each assignment In assignments
                    table.Write(record, assignment.Key, CStr(assignment.Value))
                Next
            Next
            table.Save()
            Return records.Count
        End Function

        ' A ? takes the next parameter; 'text' is a literal.
        Friend Shared Function Operand(text As String, values As Queue(Of Object)) As Object
            Return If(text = "?", values.Dequeue(), text.Trim("'"c))
        End Function
    End Class

    ' Holds all its rows, so the table may be updated while the reader is open.
    Public Class OleDbDataReader
        Private ReadOnly Rows As List(Of Dictionary(Of String, Object))
        Private Position As Integer = -1

        Friend Sub New(rows As List(Of Dictionary(Of String, Object)))
            Me.Rows = rows
        End Sub

        Public Function Read() As Boolean
            Position += 1
            Return Position < Rows.Count
        End Function

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return Rows(Position)(name)
            End Get
        End Property

        Public Sub Close()
        End Sub
    End Class

    Friend Class DbfTable
        Private Shared ReadOnly Latin1 As Encoding = Encoding.Latin1
        Private ReadOnly FilePath As String
        Private ReadOnly Data As Byte()
        Private ReadOnly Memo As Byte()
        Private ReadOnly HeaderLength, RecordLength As Integer
        Friend ReadOnly Names As New List(Of String)
        Private ReadOnly Fields As New Dictionary(Of String, (Type As Char, Offset As Integer, Length As Integer))(StringComparer.OrdinalIgnoreCase)

        Public Sub New(folder As String, table As String)
            Dim name = table.Replace("#", ".")
            If Path.GetExtension(name) = "" Then name &= ".dbf"
            FilePath = Find(folder, name)
            Data = File.ReadAllBytes(FilePath)
            HeaderLength = BitConverter.ToUInt16(Data, 8)
            RecordLength = BitConverter.ToUInt16(Data, 10)
            Dim offset = 1
            Dim descriptor = 32
            While Data(descriptor) <> &HD
                Dim field = Latin1.GetString(Data, descriptor, 11).Split(ChrW(0))(0)
                Names.Add(field)
                Fields(field) = (ChrW(Data(descriptor + 11)), offset, Data(descriptor + 16))
                offset += Data(descriptor + 16)
                descriptor += 32
            End While
            Dim memoPath = Find(folder, Path.GetFileNameWithoutExtension(name) & ".dbt")
            If memoPath IsNot Nothing Then Memo = File.ReadAllBytes(memoPath)
        End Sub

        Private Shared Function Find(folder As String, name As String) As String
            Return Directory.GetFiles(folder).FirstOrDefault(Function(f) String.Equals(Path.GetFileName(f), name, StringComparison.OrdinalIgnoreCase))
        End Function

        ' The records that are not deleted and meet every condition.
        Public Function Matching(where As String, values As Queue(Of Object)) As List(Of Integer)
            Dim conditions As New List(Of Func(Of Integer, Boolean))
            If where <> "" Then
                For Each condition In Regex.Split(where, "\s+and\s+", RegexOptions.IgnoreCase)
                    Dim m = Regex.Match(condition, "^\s*(\w+)\s*(=|in)\s*(.+?)\s*$", RegexOptions.IgnoreCase)
                    Dim column = m.Groups(1).Value
                    Dim wanted As New List(Of Object)
                    If m.Groups(2).Value = "=" Then
                        wanted.Add(OleDbCommand.Operand(m.Groups(3).Value, values))
                    Else
                        For Each literal As Match In Regex.Matches(m.Groups(3).Value, "'([^']*)'")
                            wanted.Add(literal.Groups(1).Value)
                        Next
                    End If
                    conditions.Add(Function(record) wanted.Any(Function(w) Equal(Text(record, column), w)))
                Next
            End If
            Dim count = BitConverter.ToInt32(Data, 4)
            Return Enumerable.Range(0, count).Where(Function(r) Data(HeaderLength + r * RecordLength) <> AscW("*"c) AndAlso conditions.All(Function(c) c(r))).ToList()
        End Function

        ' A number compares as a number, anything else as text.
        Private Shared Function Equal(field As String, wanted As Object) As Boolean
            If TypeOf wanted Is String Then Return String.Equals(field, CStr(wanted), StringComparison.OrdinalIgnoreCase)
            Return IsNumeric(field) AndAlso Val(field) = CDbl(wanted)
        End Function

        Private Function Text(record As Integer, column As String) As String
            Dim field = Fields(column)
            Return Latin1.GetString(Data, HeaderLength + record * RecordLength + field.Offset, field.Length).Trim()
        End Function

        ' A field that is all blanks is DBNull; a memo field gives the text of its block in the .dbt.
        Public Function Value(record As Integer, column As String) As Object
            Dim content = Text(record, column)
            If content = "" Then Return DBNull.Value
            If Fields(column).Type <> "M"c Then Return content
            Dim blockSize As Integer = BitConverter.ToUInt16(Memo, 20)
            Dim start = CInt(content) * If(blockSize = 0, 512, blockSize)
            If Memo(start) = &HFF AndAlso Memo(start + 1) = &HFF AndAlso Memo(start + 2) = 8 AndAlso Memo(start + 3) = 0 Then
                Return Latin1.GetString(Memo, start + 8, BitConverter.ToInt32(Memo, start + 4) - 8)
            End If
            Return Latin1.GetString(Memo, start, Array.IndexOf(Memo, CByte(&H1A), start) - start)
        End Function

        ' Pads the value to the field's width: numbers right-aligned, text left-aligned.
        Public Sub Write(record As Integer, column As String, value As String)
            Dim field = Fields(column)
            value = If("NF".Contains(field.Type), value.PadLeft(field.Length), value.PadRight(field.Length)).Substring(0, field.Length)
            Latin1.GetBytes(value).CopyTo(Data, HeaderLength + record * RecordLength + field.Offset)
        End Sub

        Public Sub Save()
            File.WriteAllBytes(FilePath, Data)
        End Sub
    End Class

End Namespace
