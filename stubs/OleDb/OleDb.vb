' Replacement for the ACE OLE DB provider (Microsoft.ACE.OLEDB.12.0), which can't be had here: the
' few System.Data.OleDb members that Form1 calls, compiled into the program. The workbook that the
' connection string's Data Source names is read with ExcelDataReader; each sheet, its first row the
' header, becomes an in-memory SQLite table named like the sheet with a trailing $, and the query
' runs there as it is, but for "TOP n" becoming "LIMIT n".
Imports System.Text.RegularExpressions
Imports ExcelDataReader
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Private ReadOnly Plik As String
        Friend Baza As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Plik = Regex.Match(connectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
        End Sub

        Public Sub Open()
            Baza = New SqliteConnection("Data Source=:memory:")
            Baza.Open()
            Using s = IO.File.OpenRead(Plik), arkusze = ExcelReaderFactory.CreateReader(s)
                Do
                    Wczytaj_Arkusz(arkusze)
                Loop While arkusze.NextResult()
            End Using
        End Sub

        Private Sub Wczytaj_Arkusz(ByVal arkusz As IExcelDataReader)
            If Not arkusz.Read() Then Return
            Dim kolumny = Enumerable.Range(0, arkusz.FieldCount).Select(Function(i) If(arkusz.GetValue(i) Is Nothing, "F" & (i + 1), arkusz.GetValue(i).ToString)).ToList
            Wykonaj("CREATE TABLE [" & arkusz.Name & "$] (" & String.Join(", ", kolumny.Select(Function(k) "[" & k & "]")) & ")")
            Dim wstaw = "INSERT INTO [" & arkusz.Name & "$] VALUES (" & String.Join(", ", kolumny.Select(Function(k, i) "@p" & i)) & ")"
            While arkusz.Read()
                Using polecenie As New SqliteCommand(wstaw, Baza)
                    For i = 0 To kolumny.Count - 1
                        polecenie.Parameters.AddWithValue("@p" & i, If(arkusz.GetValue(i), DBNull.Value))
                    Next
                    polecenie.ExecuteNonQuery()
                End Using
            End While
        End Sub

        Private Sub Wykonaj(ByVal sql As String)
            Using polecenie As New SqliteCommand(sql, Baza)
                polecenie.ExecuteNonQuery()
            End Using
        End Sub

        Public Sub Close()
            If Baza IsNot Nothing Then Baza.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Friend ReadOnly Zapytanie As String
        Friend ReadOnly Polaczenie As OleDbConnection

        Public Sub New(ByVal query As String, ByVal connection As OleDbConnection)
            Zapytanie = query
            Polaczenie = connection
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable

        Private ReadOnly Polecenie As OleDbCommand

        Public Sub New(ByVal command As OleDbCommand)
            Polecenie = command
        End Sub

        Public Function Fill(ByVal tabela As DataTable) As Integer
            Dim sql = Polecenie.Zapytanie
            Dim top = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)", RegexOptions.IgnoreCase)
            If top.Success Then sql = "SELECT " & sql.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
            Using adapter As New SqliteDataAdapter(New SqliteCommand(sql, Polecenie.Polaczenie.Baza))
                Return adapter.Fill(tabela)
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
