' Turns text containing <b>, </b>, <i> and </i> tokens into a list of WPF Runs. Each tag token
' toggles a flag, and each other token becomes a Run styled by the flags current at that point.
Imports System.Windows.Documents

Public Class clsWordSplitter

  Private Const BoldStartTag As String = "<b>"
  Private Const BoldEndTag As String = "</b>"
  Private Const ItalicStartTag As String = "<i>"
  Private Const ItalicEndTag As String = "</i>"

  Public Function SplitWords(Text As String) As List(Of Run)

    Dim BoldMode As Boolean = False
    Dim ItalicMode As Boolean = False
    Dim Runs As New List(Of Run)

    Try
      Dim Words As List(Of String) = clsSpaceSplitter.Split(Text)

      ' Walks backward so RemoveAt never shifts entries not yet visited; consecutive entries that
      ' contain spaces collapse into one, e.g. "a"," "," ","b" becomes "a","  ","b".
      For i = Words.Count - 1 To 1 Step -1
        If Words(i).Contains(" ") AndAlso Words(i - 1).Contains(" ") Then
          Words(i - 1) = String.Format("{0}{1}", Words(i - 1), Words(i))
          Words.RemoveAt(i)
        End If
      Next

      For i = 0 To Words.Count - 1

        Dim item As String = Words(i)
        ' A tag is recognised only as a whole token; a style stays on until its end tag, or to the
        ' end of the text if none follows.
        If item = BoldStartTag Then
          BoldMode = True
        ElseIf item = BoldEndTag Then
          BoldMode = False
        ElseIf item = ItalicStartTag Then
          ItalicMode = True
        ElseIf item = ItalicEndTag Then
          ItalicMode = False
        Else

          Dim oWord As Run = New Run(item)
          If BoldMode Then oWord.FontWeight = Windows.FontWeights.Bold
          If ItalicMode Then oWord.FontStyle = Windows.FontStyles.Italic
          Runs.Add(oWord)

        End If

      Next

    Catch ex As Exception : clsError.ShowError(ex)
    End Try

    ' After an error, the runs built so far are still returned.
    Return Runs

  End Function

End Class
