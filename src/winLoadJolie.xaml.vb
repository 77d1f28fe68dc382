' Dialog that lists the collections a user can pick and exposes the choice in SelectedCollection
' once it closes. On load, GetCollections supplies fixed names plus custom ones fetched through
' clsJolie, and each name is added both to the list box and to m_CollList. Selecting an item
' enables OK and records its text, while Cancel clears it.
Imports System
Imports System.Collections.Generic
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Newtonsoft.Json
Imports System.Xml.Linq

Partial Public Class winLoadJolie
    Public SelectedCollection As String

    Private Sub winLoadJolie_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            For Each Collection In GetCollections()
                Dim lbi As ListBoxItem = New ListBoxItem With { .Content = Collection}
                lstCollections.Items.Add(lbi)
                m_CollList.Add(Collection)
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' Cleared so that a caller reading it after a cancel sees no collection, even if one was
        ' highlighted.
        SelectedCollection = String.Empty
        DialogResult = False
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        DialogResult = True
    End Sub

    Private Sub lstCollections_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstCollections.SelectionChanged
        Try
            btnOK.IsEnabled = True
            ' Items are added as ListBoxItem objects with no value path, so SelectedValue is the
            ' item itself and its Content is the collection name.
            SelectedCollection = CType(lstCollections.SelectedValue, ListBoxItem).Content
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub lstCollections_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lstCollections.MouseDoubleClick
        ' Like OK, only once a collection is chosen.
        If btnOK.IsEnabled Then DialogResult = True
    End Sub

    ''' <summary>
    ''' The order is fixed: the four built-in names, then each non-empty Collection element from the
    ''' reply, then Flagged. A failed request or a non-200 reply is reported, and the list comes
    ''' back with only the four built-in names.
    ''' </summary>
    Private Function GetCollections() As List(Of String)
        Dim AllCollections As List(Of String) = New List(Of String)
        Try
            AllCollections.Add("All")
            AllCollections.Add("Owned")
            AllCollections.Add("Ordered")
            AllCollections.Add("Wish List")

            Dim CmdName As String = "?cmd=""getdata""&item=""customcollections"""
            Dim result As TCPResult = clsJolie.GetResult(CmdName)
            If result.HTTPResult = "200" Then
                Dim QueryResults = XDocument.Parse(result.RawData).Descendants("Collection")
                For Each Collection As XElement In QueryResults
                    If Collection.Value <> String.Empty Then AllCollections.Add(Collection.Value)
                Next
            Else
                Throw New Exception($"HTTPJolie: {result.Description}")
            End If

            AllCollections.Add("Flagged")
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return AllCollections
    End Function

    Private m_CollList As List(Of String) = New List(Of String)
    Private m_CollCount As List(Of Integer) = New List(Of Integer)
    Private m_CollIndex As Integer = 0


End Class
