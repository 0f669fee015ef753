' Stand-in for the ACE OLE DB text driver, which is a Windows DLL (and Mono's System.Data.OleDb
' is not implemented): it reads a CSV file as that driver does, with the schema.ini beside it.
Namespace Global.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Folder As String
        Friend ReadOnly Ustawienia As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ' Data Source is the folder; Extended Properties give HDR and CharacterSet.
        Public Sub New(polaczenie As String)
            Dim pomBuilder As New Common.DbConnectionStringBuilder With {.ConnectionString = polaczenie}
            Folder = pomBuilder("Data Source")
            For Each pomUstawienie In pomBuilder("Extended Properties").ToString.Split(";"c)
                Dim pomPara = pomUstawienie.Split("="c)
                If pomPara.Length = 2 Then Ustawienia(pomPara(0).Trim) = pomPara(1).Trim
            Next
        End Sub

        Public Sub Open()
            If Not Directory.Exists(Folder) Then Throw New DirectoryNotFoundException(Folder)
        End Sub

        ' The driver holds nothing open between reads.
        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbCommand
        Friend ReadOnly Sql As String
        Friend ReadOnly Polaczenie As OleDbConnection

        Public Sub New(sql As String, polaczenie As OleDbConnection)
            Me.Sql = sql
            Me.Polaczenie = polaczenie
        End Sub

        Public Sub Dispose()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly Polecenie As OleDbCommand

        Public Sub New(polecenie As OleDbCommand)
            Me.Polecenie = polecenie
        End Sub

        Public Sub Dispose()
        End Sub

        ' SELECT [TOP n] * FROM [file]: ColN=Name in the file's section of schema.ini names the
        ' Nth field, counted from 1 (Col0 names none); a field with no name is FN. All are text;
        ' HDR=Yes skips the header row; an empty field is DBNull.
        Public Function Fill(tabela As DataTable) As Integer
            Dim pomSql = Regex.Match(Polecenie.Sql, "^SELECT\s+(?:TOP\s+(\d+)\s+)?\*\s+FROM\s+\[(.+)\]$", RegexOptions.IgnoreCase)
            If Not pomSql.Success Then Throw New ArgumentException("Nieobsługiwane polecenie: " & Polecenie.Sql)
            Dim pomSekcja = False
            Dim pomNazwy As New Dictionary(Of Integer, String)
            For Each pomLinia In File.ReadAllLines(Path.Combine(Polecenie.Polaczenie.Folder, "schema.ini"))
                If pomLinia.StartsWith("[") Then pomSekcja = pomLinia.Trim.Equals("[" & pomSql.Groups(2).Value & "]", StringComparison.OrdinalIgnoreCase)
                Dim pomKolumna = Regex.Match(pomLinia, "^Col(\d+)=(\S+)", RegexOptions.IgnoreCase)
                If pomSekcja AndAlso pomKolumna.Success Then pomNazwy(CInt(pomKolumna.Groups(1).Value)) = pomKolumna.Groups(2).Value
            Next
            For pomNr = 1 To If(pomNazwy.Count = 0, 0, pomNazwy.Keys.Max)
                tabela.Columns.Add(If(pomNazwy.ContainsKey(pomNr), pomNazwy(pomNr), "F" & pomNr), GetType(String))
            Next
            Fill = 0
            Dim pomTop = If(pomSql.Groups(1).Success, CInt(pomSql.Groups(1).Value), Integer.MaxValue)
            Using pomParser As New FileIO.TextFieldParser(Path.Combine(Polecenie.Polaczenie.Folder, pomSql.Groups(2).Value), Text.Encoding.GetEncoding(CInt(Polecenie.Polaczenie.Ustawienia("CharacterSet")))) With {.Delimiters = {","}, .HasFieldsEnclosedInQuotes = True}
                If Polecenie.Polaczenie.Ustawienia("HDR").Equals("Yes", StringComparison.OrdinalIgnoreCase) Then pomParser.ReadFields()
                Do While Fill < pomTop AndAlso Not pomParser.EndOfData
                    tabela.Rows.Add(pomParser.ReadFields.Take(tabela.Columns.Count).Select(Function(pomPole) If(pomPole = "", DBNull.Value, CObj(pomPole))).ToArray)
                    Fill += 1
                Loop
            End Using
        End Function
    End Class

End Namespace
