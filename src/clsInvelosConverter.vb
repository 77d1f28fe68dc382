Imports System.Text
Imports System.Windows.Documents

''' <summary>
''' Turns the edited document back into the overview text it was built from: the inverse of
''' clsWordSplitter.SplitWords and ShowOverview. Bold and italic stretches get their tags once
''' each, bold outside italic; line breaks and paragraph ends become LF.
''' </summary>
Public Class clsInvelosConverter
    Private m_Text As StringBuilder
    Private m_Bold As Boolean
    Private m_Italic As Boolean

    Public Function RtfToInvelos(Document As FlowDocument) As String
        m_Text = New StringBuilder
        m_Bold = False
        m_Italic = False
        Try
            Dim FirstBlock As Boolean = True
            For Each Block As Block In Document.Blocks
                Dim Para As Paragraph = TryCast(Block, Paragraph)
                If Para IsNot Nothing Then
                    If Not FirstBlock Then m_Text.Append(ControlChars.Lf)
                    FirstBlock = False
                    AddInlines(Para.Inlines)
                End If
            Next
            SetFormat(False, False)
        Catch ex As Exception
            Call ShowError(ex)
        End Try
        Return m_Text.ToString()
    End Function

    Private Sub AddInlines(Inlines As InlineCollection)
        For Each Item As Inline In Inlines
            If TypeOf Item Is Run Then
                Dim TextRun As Run = CType(Item, Run)
                ' A run inherits the weight and style of a Bold or Italic span it stands in.
                SetFormat(TextRun.FontWeight = Windows.FontWeights.Bold, TextRun.FontStyle = Windows.FontStyles.Italic)
                m_Text.Append(TextRun.Text)
            ElseIf TypeOf Item Is LineBreak Then
                m_Text.Append(ControlChars.Lf)
            ElseIf TypeOf Item Is Span Then
                AddInlines(CType(Item, Span).Inlines)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the tags that take the text from the current format to the one given.
    ''' </summary>
    Private Sub SetFormat(Bold As Boolean, Italic As Boolean)
        ' Italic stands inside bold, so it is closed before bold changes and opened after.
        If m_Italic AndAlso (Not Italic OrElse Bold <> m_Bold) Then
            m_Text.Append("</i>")
            m_Italic = False
        End If
        If m_Bold <> Bold Then
            m_Text.Append(If(Bold, "<b>", "</b>"))
            m_Bold = Bold
        End If
        If Italic AndAlso Not m_Italic Then
            m_Text.Append("<i>")
            m_Italic = True
        End If
    End Sub
End Class
