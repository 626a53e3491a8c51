Imports System.IO
Imports System.Text.RegularExpressions

Namespace BelvoRo.VB
''' <summary>
''' Keeps a DataClass in one named section of a UTF-8 text file; the file's other sections stay.
''' A section starts with a line "[name]" and holds one line per item in order: "\a\b\" for a
''' thread and "\a\b\key=value" for a value, with the keys escaped as in DataClass paths and
''' "\", CR and LF in the value written as "\\", "\r" and "\n".
''' </summary>
Public Class DataSaveLoadClass

    Public Sub Save(ByVal aData As DataClass, ByVal aFilePath As String, ByVal aSection As String)
        Dim pLines As New List(Of String)
        Dim pSection As New List(Of String) From {"[" & aSection & "]"}
        Dim pIndex As Integer = -1
        If File.Exists(aFilePath) Then
            Dim pInSection As Boolean = False
            For Each pLine As String In File.ReadAllLines(aFilePath, System.Text.Encoding.UTF8)
                If pLine.StartsWith("[") Then pInSection = (pLine = pSection(0))
                ' The old lines of the section are dropped and the new ones go where it stood.
                If pInSection Then
                    If pIndex < 0 Then pIndex = pLines.Count
                Else
                    pLines.Add(pLine)
                End If
            Next
        End If
        Me.SaveThread(aData, "\", pSection)
        pLines.InsertRange(If(pIndex < 0, pLines.Count, pIndex), pSection)
        File.WriteAllLines(aFilePath, pLines, New System.Text.UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' Adds the section's items to aData; a missing section adds nothing.
    ''' </summary>
    Public Sub Load(ByVal aData As DataClass, ByVal aFilePath As String, ByVal aSection As String)
        Dim pInSection As Boolean = False
        For Each pLine As String In File.ReadAllLines(aFilePath, System.Text.Encoding.UTF8)
            If pLine.StartsWith("[") Then
                pInSection = (pLine = "[" & aSection & "]")
            ElseIf pInSection AndAlso pLine <> "" Then
                Dim pEqual As Integer = pLine.IndexOf("=")
                Dim pKeys() As String = TreeDBClass.Split(If(pEqual < 0, pLine, pLine.Substring(0, pEqual)))
                Dim pThread As DataClass = aData
                ' Split gives "" before the first "\"; a thread line ends in "\" and so in "" too,
                ' while a value line ends in its own key.
                For pNumber As Integer = 1 To pKeys.Length - 2
                    pThread = pThread.CreateThread(pKeys(pNumber))
                Next
                If pEqual >= 0 Then pThread.AddData(Me.UnEscapeValue(pLine.Substring(pEqual + 1)), pKeys(pKeys.Length - 1))
            End If
        Next
    End Sub

    Private Sub SaveThread(ByVal aData As DataClass, ByVal aPath As String, ByVal aLines As List(Of String))
        For Each pKey As String In aData.Key
            Dim pPath As String = aPath & TreeDBClass.EscapeKey(pKey)
            If aData.DataType(pKey) = DataClass.eDataType.Thread Then
                aLines.Add(pPath & "\")
                Me.SaveThread(aData.Thread(pKey), pPath & "\", aLines)
            Else
                aLines.Add(pPath & "=" & aData.DataValue(pKey).Replace("\", "\\").Replace(vbCr, "\r").Replace(vbLf, "\n"))
            End If
        Next
    End Sub

    Private Function UnEscapeValue(ByVal aValue As String) As String
        Return Regex.Replace(aValue, "\\(.)", Function(pMatch As Match)
                                                  Select Case pMatch.Groups(1).Value
                                                      Case "r" : Return vbCr
                                                      Case "n" : Return vbLf
                                                      Case Else : Return pMatch.Groups(1).Value
                                                  End Select
                                              End Function)
    End Function
End Class
End Namespace
