Imports System.Data.OleDb
Imports System.Globalization
Imports System.Security.Cryptography

Module modDatenbank
    Public dbConn As OleDbConnection
    Public glbConfigFile As String
    Public glbDatenanbindung As String
    Public glbDatenconnect As String
    Public glbDatenpfad As String
    Public glbDatabasePassword As String

    Function IsFileDatabase() As Boolean
        'Access-Datei in Datenpfad statt Datenbankserver über Datenconnect
        Return LCase(Trim(glbDatenanbindung)) = "access"
    End Function

    Sub Connect()
        'Datenbank öffnen; wenn nicht möglich, bleibt dbConn Nothing
        Try
            Dim cs As String
            If IsFileDatabase() Then
                cs = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & glbDatenpfad & ";Jet OLEDB:Database Password=" & glbDatabasePassword
            Else
                cs = glbDatenconnect
                If glbDatabasePassword <> "" Then cs = cs & ";Password=" & glbDatabasePassword
            End If
            dbConn = New OleDbConnection(cs)
            dbConn.Open()
        Catch ex As Exception
            LogError("Connect: " & ex.Message)
            dbConn = Nothing
        End Try
    End Sub

    Function getTableOwner(ByVal table As String) As String
        'Schema (Besitzer) der Tabelle auf dem Datenbankserver
        If IsFileDatabase() Then Return ""
        Return QueryText("SELECT table_schema FROM information_schema.tables WHERE lower(table_name)=lower(?)", table)
    End Function

    Function GetOption(ByVal name As String) As String
        'Programmoption aus der Tabelle Optionen
        Return QueryText("SELECT Wert FROM Optionen WHERE Name=?", name)
    End Function

    Function QueryText(ByVal sql As String, ByVal value As String) As String
        'erster Wert der Abfrage als Text; "" ohne Wert oder Datenbank
        Try
            Dim cmd As New OleDbCommand(sql, dbConn)
            cmd.Parameters.AddWithValue("?", value)
            Return cmd.ExecuteScalar & ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Function toSQLDate(ByVal d As Date) As String
        'Datum als SQL-Literal der Datenbank
        If IsFileDatabase() Then Return "#" & d.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "#"
        Return "'" & d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
    End Function

    Function AES_Decrypt(ByVal input As String, ByVal pass As String) As String
        'entschlüsselt, was "openssl enc -aes-256-cbc -pbkdf2 -a -A -pass pass:<pass>" verschlüsselt:
        '"Salted__", 8 Byte Salz, dann der Text; Schlüssel und IV aus PBKDF2 (SHA-256, 10000 Runden)
        If input = "" Then Return ""
        Dim data() As Byte = Convert.FromBase64String(input)
        Dim salt(7) As Byte
        Array.Copy(data, 8, salt, 0, 8)
        Dim kdf As New Rfc2898DeriveBytes(pass, salt, 10000, HashAlgorithmName.SHA256)
        Using alg As Aes = Aes.Create()
            alg.Key = kdf.GetBytes(32)
            alg.IV = kdf.GetBytes(16)
            Return Text.Encoding.UTF8.GetString(alg.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16))
        End Using
    End Function
End Module
