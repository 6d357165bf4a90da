' Provides shared helpers for the pages: role checks against the UtentiStanze table, date-part and
' capitalisation formatting, signing and checking the values a mailed link carries, random
' six-character passwords, and salted password hashing. The three role checks run the same query
' and differ only in the role name they pass. Firma and FirmaValida share one HMAC key from
' web.config, so a signature made by one is checked by the other. HashPassword and CheckPassword
' share the "PBKDF2$iterations$salt$hash" string that Pbkdf2 builds, so changing that format
' changes both.
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Data
Imports System.Web
Imports System.Web.Security
Imports FreeTextBoxControls
Imports System.Text
Imports System.Security.Cryptography
Namespace LorleNoNamespace
Public Class LorleNoClassLibrary

	Public Function CheckAdminApplication(ByVal UserName As String) As Boolean


        Dim co As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        ' --- select
        Dim sSqlSELGetUtentiStanze As String
        ' The WHERE clause already fixes the role, so any returned row means the user holds it;
        ' the selected columns only let the loop read something back.
        sSqlSELGetUtentiStanze = "SELECT [UtentiStanze].[UsernameUtente], [UtentiStanze].[RuoloLorleNo] FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo))"
        Dim cms As IDbCommand = New SqlCommand()
        cms.CommandText = sSqlSELGetUtentiStanze
        cms.Connection = co

        Dim paramUsernameUtente As IDataParameter
        paramUsernameUtente = New SqlParameter()
        paramUsernameUtente.ParameterName = "@UsernameUtente"
        paramUsernameUtente.Value = UserName
        paramUsernameUtente.DbType = DbType.String
        cms.Parameters.Add(paramUsernameUtente)

        Dim paramRuoloUtenti As IDataParameter
        paramRuoloUtenti = New SqlParameter()
        paramRuoloUtenti.ParameterName = "@RuoloLorleNo"
        paramRuoloUtenti.Value = "AdministratorApplication"
        paramRuoloUtenti.DbType = DbType.String
        cms.Parameters.Add(paramRuoloUtenti)

		Dim RuoloUtentiStanzeReturn As String
		co.Open()
        ' CloseConnection closes the connection when the reader is disposed, and the Finally block
        ' closes it again, so it is released on every path through the Try.
        Dim dr As IDataReader = cms.ExecuteReader(CommandBehavior.CloseConnection)
        Try
			While dr.Read()
				' Each row overwrites the value, so only the last row's role is kept; with several
				' rows the result is still True.
				RuoloUtentiStanzeReturn = dr("RuoloLorleNo")
			End While
			' With no rows the variable stays Nothing, and VB treats Nothing as equal to "", so
			' this returns False. If an exception is raised, the empty Catch swallows it and the
			' function returns its default, False.
			If RuoloUtentiStanzeReturn <> "" Then
				Return True
			Else
				Return False
			End If
		Catch ex As Exception
		Finally
			co.Close()
		End Try
	End Function

	Public Function CheckAdminRoom(ByVal UserName As String) As Boolean


        Dim co As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        ' --- select
        Dim sSqlSELGetUtentiStanze As String
        sSqlSELGetUtentiStanze = "SELECT [UtentiStanze].[UsernameUtente], [UtentiStanze].[RuoloLorleNo] FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo))"
        Dim cms As IDbCommand = New SqlCommand()
        cms.CommandText = sSqlSELGetUtentiStanze
        cms.Connection = co

        Dim paramUsernameUtente As IDataParameter
        paramUsernameUtente = New SqlParameter()
        paramUsernameUtente.ParameterName = "@UsernameUtente"
        paramUsernameUtente.Value = UserName
        paramUsernameUtente.DbType = DbType.String
        cms.Parameters.Add(paramUsernameUtente)

        Dim paramRuoloUtenti As IDataParameter
        paramRuoloUtenti = New SqlParameter()
        paramRuoloUtenti.ParameterName = "@RuoloLorleNo"
        ' Same query as CheckAdminApplication, differing only in the role value matched.
        paramRuoloUtenti.Value = "AdministratorRoom"
        paramRuoloUtenti.DbType = DbType.String
        cms.Parameters.Add(paramRuoloUtenti)

        Dim RuoloUtentiStanzeReturn As String
        co.Open()
        Dim dr As IDataReader = cms.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            While dr.Read()
                RuoloUtentiStanzeReturn = dr("RuoloLorleNo")
            End While
            If RuoloUtentiStanzeReturn <> "" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
        Finally
            co.Close()
        End Try
    End Function

	Public Function CheckUser(ByVal UserName As String) As Boolean

        Dim co As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        ' --- select
        Dim sSqlSELGetUtentiStanze As String
        sSqlSELGetUtentiStanze = "SELECT [UtentiStanze].[UsernameUtente], [UtentiStanze].[RuoloLorleNo] FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo))"
        Dim cms As IDbCommand = New SqlCommand()
        cms.CommandText = sSqlSELGetUtentiStanze
        cms.Connection = co

        Dim paramUsernameUtente As IDataParameter
        paramUsernameUtente = New SqlParameter()
        paramUsernameUtente.ParameterName = "@UsernameUtente"
        paramUsernameUtente.Value = UserName
        paramUsernameUtente.DbType = DbType.String
        cms.Parameters.Add(paramUsernameUtente)

        Dim paramRuoloUtenti As IDataParameter
        paramRuoloUtenti = New SqlParameter()
        paramRuoloUtenti.ParameterName = "@RuoloLorleNo"
        ' Same query as the two admin checks, matching the role "User".
        paramRuoloUtenti.Value = "User"
        paramRuoloUtenti.DbType = DbType.String
        cms.Parameters.Add(paramRuoloUtenti)

        Dim RuoloUtentiStanzeReturn As String
        co.Open()
        Dim dr As IDataReader = cms.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            While dr.Read()
                RuoloUtentiStanzeReturn = dr("RuoloLorleNo")
            End While
            If RuoloUtentiStanzeReturn <> "" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
        Finally
            co.Close()
        End Try
    End Function

    Public Function RenderDay(ByVal Day As String) As String
        Dim mydate As New DateTime
        ' The string is turned into a DateTime by VB's implicit conversion, which follows the
        ' current culture; text that cannot be read as a date throws InvalidCastException.
        mydate = Day
        ' The Integer day is converted to the String return type, so a single-digit day comes back
        ' without a leading zero.
        Return mydate.Day
    End Function

    Public Function RenderMonth(ByVal Month As String) As String
        Dim mydate As New DateTime
        mydate = Month
        Return mydate.Month
    End Function

    Public Function RenderYear(ByVal Year As String) As String
        Dim mydate As New DateTime
        mydate = Year
        Return mydate.Year
    End Function

    Public Function UpperCaseFirst(ByVal stringa) As String
        ' Upper-cases the first character and lower-cases the rest, so "hELLO" becomes "Hello". On
        ' an empty string Len(stringa) - 1 is -1 and Right raises an ArgumentException.
        Return UCase(Left(stringa, 1)) + LCase(Right(stringa, Len(stringa) - 1))
    End Function

    ''' <summary>
    ''' Signature of the values a mailed link carries: HMAC-SHA256, keyed with web.config's strChiaveFirma,
    ''' of each value preceded by its length, as hex. Only the site, which holds the key, can make it.
    ''' </summary>
    Public Shared Function Firma(ByVal ParamArray Valori() As String) As String
        Dim Testo As New StringBuilder
        For Each Valore As String In Valori
            ' The length prefix keeps value boundaries apart: ("ab","c") becomes "2:ab1:c" while
            ' ("a","bc") becomes "1:a2:bc", so the two sets sign differently.
            Testo.Append(Len(Valore)).Append(":").Append(Valore)
        Next
        Dim Hmac As New HMACSHA256(Encoding.UTF8.GetBytes(ConfigurationSettings.AppSettings("strChiaveFirma")))
        ' The 32-byte hash comes out of BitConverter as dash-separated hex pairs; removing the
        ' dashes leaves 64 upper-case hex characters.
        Return BitConverter.ToString(Hmac.ComputeHash(Encoding.UTF8.GetBytes(Testo.ToString))).Replace("-", "")
    End Function

    ''' <summary>
    ''' True only when the signature that came with a link is Firma of the values that came with it
    ''' (compared in constant time); a missing signature is not valid.
    ''' </summary>
    Public Shared Function FirmaValida(ByVal FirmaGiunta As String, ByVal ParamArray Valori() As String) As Boolean
        Dim Attesa As String = Firma(Valori)
        ' A length mismatch alone makes the result non-zero. A missing signature has Len 0, so the
        ' loop below runs no times and 0 Xor 64 rejects it.
        Dim Diversi As Integer = Len(FirmaGiunta) Xor Len(Attesa)
        For i As Integer = 0 To Math.Min(Len(FirmaGiunta), Len(Attesa)) - 1
            ' Every character pair is OR-ed into the total rather than stopping at the first
            ' difference, so the time taken does not depend on where the strings differ.
            Diversi = Diversi Or (AscW(FirmaGiunta.Chars(i)) Xor AscW(Attesa.Chars(i)))
        Next
        Return Diversi = 0
    End Function

    Private Shared Function CryptoRnd() As Double
        Dim bytes(2) As Byte
        Dim rng As New RNGCryptoServiceProvider
        rng.GetBytes(bytes)
        ' The three bytes form a 24-bit integer divided by 2^24, giving a value from 0 up to but
        ' not including 1. For example, bytes 128, 0, 0 give 8388608 / 16777216 = 0.5.
        Return ((CInt(bytes(0)) * 65536) + (CInt(bytes(1)) * 256) + CInt(bytes(2))) / 16777216.0
    End Function

    Public Shared Function RandPw() As String

        Dim i As Object
        Dim a, b, c, d, e, f As Object

        'starting password length or keys to be alowed in the password
        i = 35
        ' define the character in a array
        Dim keys(i - 1) As Char
        keys(0) = "a"
        keys(1) = "b"
        keys(2) = "c"
        keys(3) = "d"
        keys(4) = "e"
        keys(5) = "f"
        keys(6) = "g"
        keys(7) = "h"
        keys(8) = "i"
        keys(9) = "j"
        keys(10) = "k"
        keys(11) = "l"
        keys(12) = "m"
        keys(13) = "n"
        keys(14) = "o"
        keys(15) = "p"
        keys(16) = "q"
        keys(17) = "r"
        keys(18) = "s"
        keys(19) = "t"
        keys(20) = "u"
        keys(21) = "v"
        keys(22) = "w"
        keys(23) = "x"
        keys(24) = "y"
        keys(25) = "z"
        keys(26) = "1"
        keys(27) = "2"
        keys(28) = "3"
        keys(29) = "4"
        keys(30) = "5"
        keys(31) = "6"
        keys(32) = "7"
        keys(33) = "8"
        keys(34) = "9"

        ' Each index is Int(34 * r + 1) for a fresh r from CryptoRnd; r = 0.5 gives Int(18) = 18,
        ' so keys(18), "s".
        a = Int(((i - 1) * CryptoRnd()) + 1)
        b = Int(((i - 1) * CryptoRnd()) + 1)
        c = Int(((i - 1) * CryptoRnd()) + 1)
        d = Int(((i - 1) * CryptoRnd()) + 1)
        e = Int(((i - 1) * CryptoRnd()) + 1)
        f = Int(((i - 1) * CryptoRnd()) + 1)

        ' create a password of 6 caracters
        RandPw = keys(a) & keys(b) & keys(c) & keys(d) & keys(e) & keys(f)

    End Function

    ''' <summary>
    ''' The form Utenti.Password is stored in: "PBKDF2$iterations$salt$hash", PBKDF2 (HMAC-SHA1,
    ''' Rfc2898DeriveBytes) of the password with a random 16-byte salt, salt and hash in Base64.
    ''' </summary>
    Public Shared Function HashPassword(ByVal Password As String) As String
        Dim salt(15) As Byte
        Dim rng As New RNGCryptoServiceProvider
        rng.GetBytes(salt)
        ' A fresh salt on each call means hashing the same password twice gives different strings,
        ' so stored hashes must be checked through CheckPassword and not compared with a new
        ' HashPassword result.
        Return Pbkdf2(Password, salt, 10000)
    End Function

    Private Shared Function Pbkdf2(ByVal Password As String, ByVal Salt As Byte(), ByVal Iterations As Integer) As String
        Dim kdf As New Rfc2898DeriveBytes(Password, Salt, Iterations)
        ' Twenty bytes is the output size of HMAC-SHA1. The iteration count and salt are written
        ' into the string so CheckPassword can repeat the derivation later.
        Return "PBKDF2$" & Iterations & "$" & Convert.ToBase64String(Salt) & "$" & Convert.ToBase64String(kdf.GetBytes(20))
    End Function

    ''' <summary>
    ''' True when the password typed matches the stored one: a stored hash is compared through
    ''' HashPassword's form; a row stored before passwords were hashed holds the password itself.
    ''' </summary>
    Public Shared Function CheckPassword(ByVal Password As String, ByVal Stored As String) As Boolean
        Dim parts As String() = Stored.Split("$"c)
        ' A stored value that does not split into four parts headed by PBKDF2 is compared as plain
        ' text. An empty stored value never matches, even when the typed password is also empty.
        If parts.Length <> 4 OrElse parts(0) <> "PBKDF2" Then Return Stored <> "" AndAlso Password = Stored
        ' The hash is derived again with the stored salt and iteration count, and the whole
        ' rebuilt string is compared with the stored one. A stored string whose salt is not valid
        ' Base64 or whose count is not a number throws instead of returning False.
        Return Pbkdf2(Password, Convert.FromBase64String(parts(2)), CInt(parts(1))) = Stored
    End Function

End Class

End Namespace
