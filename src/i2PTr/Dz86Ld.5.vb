Imports System.Collections.Concurrent

Namespace i2PTr
Partial Public Class Dz86Ld
    Partial Private Class Li1e5QD
        Public Property LastLogin As DateTime
        Public Property LastActivity As DateTime
        Public Property IsOnline As Boolean
        ''' <summary>
        ''' This is Nothing until assigned. Once set, the concurrent dictionary allows reads and
        ''' writes from several threads.
        ''' </summary>
        Public Property Preferences As ConcurrentDictionary(Of String, String)
    End Class

    Private Class a9R0Tif
        Public Property PartyId As String
        Public Property Name As String
        Public Property HostId As String
        Public Property StartTime As DateTime
        ''' <summary>
        ''' DateTime is a value type, so an unset EndTime reads as DateTime.MinValue rather than
        ''' Nothing.
        ''' </summary>
        Public Property EndTime As DateTime
        ''' <summary>
        ''' This is Nothing until assigned because there is no initializer. List(Of T) is not
        ''' thread-safe, unlike Preferences in Li1e5QD.
        ''' </summary>
        Public Property Participants As List(Of String)
        Public Property IsActive As Boolean
        Public Property IsStarted As Boolean
    End Class

    Private Class Ca0m7B3
        Public Property MessageId As String
        Public Property UserId As String
        Public Property Content As String
        Public Property Timestamp As DateTime
        Public Property PartyId As String
    End Class

    Private Class f4FPb6w
        Public Property PartyId As String
        Public Property Name As String
        ''' <summary>
        ''' This count is stored apart from any participant list, so whoever fills it must keep it
        ''' in step.
        ''' </summary>
        Public Property ParticipantCount As Integer
        Public Property IsActive As Boolean
    End Class

    Private Class n7QHf68
        Public Property PartyId As String
        Public Property InviterId As String
        ''' <summary>
        ''' If unset, Expiry is DateTime.MinValue, which is earlier than any real time.
        ''' </summary>
        Public Property Expiry As DateTime
        Public Property Token As String
    End Class

    Private Class j7LDq3e
        Public Property Timestamp As DateTime
        Public Property Message As String
        Public Property Level As Sy1s2Q8
    End Class

    Private Class j4QDg2t
        Private ReadOnly _connectionString As String

        Public Sub New(connectionString As String)
            _connectionString = connectionString
        End Sub

        Public Sub p0Q2Rnk(id As String)
        End Sub

        Public Sub y3N8WxC(id As String)
        End Sub

        Public Sub c9M1Dxa(id As String, value As String)
        End Sub

        Public Sub g7BTy9c(id As String, value As String)
        End Sub

        Public Sub f7KMs5t(id As String)
        End Sub

        Public Sub s2HLg71(id As String)
        End Sub

        Public Sub Do0k7KC(id As String, value As String)
        End Sub

        Public Function q4L9BdJ(id As String) As r4AJy5e
            ' Builds a new r4AJy5e on each call, with Bandwidth left at its Integer default of 0.
            Return New r4AJy5e()
        End Function
    End Class

    Private Class g9PDa32
        Private ReadOnly _encryptionLevel As e4P0EsL

        Public Sub New(level As e4P0EsL)
            _encryptionLevel = level
        End Sub

        Public Function z7L6Xye(text As String) As String
            Return text
        End Function

        Public Function Ym17MyZ(text As String) As String
            Return text
        End Function

        Public Function Nr92SgT() As String
            ' Returns a fresh GUID string in the default "D" format (36 characters with hyphens)
            ' on each call, so repeated calls give distinct tokens in practice.
            Return Guid.NewGuid().ToString()
        End Function

        Public Function Sy81RtN(token As String) As Boolean
            Return True
        End Function

        Public Function m6DAf52(input As String) As Boolean
            Return True
        End Function
    End Class

    Private Class m8TNy67
        Private ReadOnly _dbConnection As String

        Public Sub New(connectionString As String)
            _dbConnection = connectionString
        End Sub

        Public Sub x0Z9DyS(eventName As String, data As Object)
        End Sub

        Public Sub t3PYe60(entry As j7LDq3e)
        End Sub

        Public Sub Ze89Adb()
        End Sub

        Public Function Az0n3GL(key As String, since As DateTime) As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object)()
        End Function
    End Class

    Private Class r4AJy5e
        Public Property Bandwidth As Integer
    End Class

    ''' <summary>
    ''' Carries only a message; no constructor takes an inner exception.
    ''' </summary>
    Private Class f8QBb0q
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Enum y9PLb8c
        Login
        Logout
        Update
    End Enum

    Private Enum e4P0EsL
        High
    End Enum

    Private Enum Sy1s2Q8
        Info
    End Enum

    Private Class ModerationResult
    End Class

End Class
End Namespace
