' Checks whether a remote version file lists a newer release of a program, and returns that listed
' version. It returns an empty string when there is none or the check cannot run. Each public
' overload reduces its input to a name and a major.minor.build string, then calls the two-argument
' CheckUpdate. That overload rebuilds the shared dictionary from the file on every call before
' comparing versions numerically. Errors are reported through clsError rather than thrown.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Reflection

Public Class clsUpdate

#Region "Private declarations"
    ''' <summary>
    ''' Maps each program name to its listed version and is replaced on every BuildDictionary call;
    ''' NewExists reads it, so it must be built first.
    ''' </summary>
    Private Shared dict As Dictionary(Of String, String)
    Private Const VersionFile As String = "http://updates.example/Versions.txt"
#End Region 'Private declarations

#Region "Public methods"
    Public Shared Function CheckUpdate(ProgName As String,
CurrentVersion As String) As String
        Dim Result As String
        Try
            If Not NetworkInterface.GetIsNetworkAvailable() Then
                Return String.Empty
            End If
            If Not BuildDictionary() Then Return String.Empty
            If Not dict.ContainsKey(ProgName) Then Return String.Empty
            ' Identical strings end here, but differing strings still go to the numeric check, so
            ' "1.02.0" against "1.2.0" yields no update.
            If dict(ProgName) = CurrentVersion Then
                Return String.Empty
            Else
                Result = dict(ProgName)
            End If
            If Not NewExists(ProgName, CurrentVersion) Then
                Return String.Empty
            Else
                Return Result
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
            Return String.Empty
        End Try
    End Function

    Public Shared Function CheckUpdate(assembly As Assembly) As String
        Dim Parts As String()
        Parts = assembly.FullName.Split(","c)
        Dim ProgName As String
        ProgName = Parts(0)
        Dim versionParts As String()
        versionParts =
        Parts(1).Split("="c)(1).Split("."c)

        Dim CurrentVersion As String
        CurrentVersion = String.Join(".", New String() {versionParts(0), versionParts(1), versionParts(2)})

        Return CheckUpdate(ProgName, CurrentVersion)
    End Function

    Public Shared Function CheckUpdate() As String
        Dim CurrentVersion As String
        With My.Application.Info.Version
            CurrentVersion = $"{ .Major}.{ .Minor}.{ .Build}"
        End With

        Return CheckUpdate(My.Application.Info.ProductName, CurrentVersion)
    End Function

#End Region 'Public methods

#Region "Private methods"
    ''' <summary>
    ''' Returns True once at least one line splits on whitespace into exactly two fields, name then
    ''' version; other lines are skipped, and a failed download returns False without showing an
    ''' error.
    ''' </summary>
    Private Shared Function BuildDictionary() As Boolean
        Dim Result As Boolean = False
        Try
            dict = New Dictionary(Of String, String)()
            Using wc As New WebClient()

                Dim strm As IO.Stream
                Try
                    wc.Headers.Add("User-Agent: Other")
                    strm = wc.OpenRead(VersionFile)
                Catch ex As Exception
                    Return False
                End Try

                ' Closing the reader closes the stream, and with it the connection.
                Using sr As New IO.StreamReader(strm)
                    Dim items As String()

                    While sr.Peek() >= 0
                        items =
                        sr.ReadLine().Split()

                        If items.Count = 2 Then
                            dict.Add(items(0), items(1))
                            Result = True
                        End If
                    End While
                End Using
            End Using
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return Result
    End Function

    Private Shared Function NewExists(ProgName As String,
CurrentVersion As String) As Boolean
        Try
            Dim CurrentParts As String()
            CurrentParts = CurrentVersion.Split(".")
            Dim newParts As String()
            newParts = dict(ProgName).Split(".")
            ' Compares major, minor, then build as integers and decides at the first field that
            ' differs: current 1.9.0 against listed 1.10.0 gives True at the minor field, while
            ' all-equal fields fall through to False.
            If CInt(CurrentParts(0)) > CInt(newParts(0)) Then Return False
            'major higher
            If CInt(CurrentParts(0)) < CInt(newParts(0)) Then Return True
            'major lower
            If CInt(CurrentParts(1)) > CInt(newParts(1)) Then Return False
            'minor higher
            If CInt(CurrentParts(1)) < CInt(newParts(1)) Then Return True
            'minor lower
            If CInt(CurrentParts(2)) > CInt(newParts(2)) Then Return False
            'bulid higher
            If CInt(CurrentParts(2)) < CInt(newParts(2)) Then Return True
            'build lower
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return False
    End Function
#End Region 'Private methods
End Class
