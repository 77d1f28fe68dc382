' Stand-in for NHunspell's Hunspell class (the NHunspell package is not served here). It holds
' only the members that OverviewCheckPlus calls and hands each on to WeCantSpell.Hunspell, a
' managed port of Hunspell that reads the same .aff and .dic files.
Imports System.Collections.Generic
Imports System.Linq
Imports WeCantSpell.Hunspell

Namespace NHunspell

    Public Class Hunspell
        Private ReadOnly m_WordList As WordList

        Public Sub New(affFile As String, dictFile As String)
            m_WordList = WordList.CreateFromFiles(dictFile, affFile)
        End Sub

        Public Function Spell(word As String) As Boolean
            Return m_WordList.Check(word)
        End Function

        Public Function Suggest(word As String) As List(Of String)
            Return m_WordList.Suggest(word).ToList()
        End Function

        ''' <summary>
        ''' Adds the word to the dictionary in memory only; the files are not changed.
        ''' </summary>
        Public Function Add(word As String) As Boolean
            Return m_WordList.Add(word)
        End Function
    End Class

End Namespace
