Imports System.Reflection

''' <summary>
''' Temporary folders, the form's message loop and its events, shared by the tests.
''' </summary>
Module TestHelper
    Function NewTempFolder() As String
        Dim aPath As String = Path.Combine(Path.GetTempPath(), "DocToolTest_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(aPath)
        Return aPath
    End Function

    ''' <summary>
    ''' Pumps the window's messages until aDone is True or 60 seconds have passed.
    ''' </summary>
    Function WaitFor(aDone As Func(Of Boolean)) As Boolean
        Dim aLimit As Date = Now.AddSeconds(60)
        While Not aDone() AndAlso Now < aLimit
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return aDone()
    End Function

    ''' <summary>
    ''' Raises a protected event method such as OnDragDrop on a control, as Windows Forms does.
    ''' </summary>
    Sub Raise(aControl As Control, aMethod As String, aArgs As EventArgs)
        GetType(Control).GetMethod(aMethod, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(aControl, {aArgs})
    End Sub

    ''' <summary>
    ''' Fills a DataClass or a TreeDBClass from lines "\a\b\" (a thread) and "\a\b\key=value".
    ''' </summary>
    Sub Fill(aTree As Object, ParamArray aLines As String())
        For Each aLine As String In aLines
            Dim aParts As String() = aLine.Split({"="c}, 2)
            Dim aKeys As String() = aParts(0).Trim("\"c).Split("\"c)
            Dim aThread As Object = aTree
            For Each aKey As String In aKeys.Take(aKeys.Length - aParts.Length + 1)
                aThread = aThread.CreateThread(aKey)
            Next
            If aParts.Length = 2 Then aThread.AddData(aParts(1), aKeys.Last())
        Next
    End Sub

    ''' <summary>
    ''' Runs FormMain.RunCli and gives its exit code and what it printed to standard error.
    ''' </summary>
    Function RunCli(ParamArray aArgs As String()) As Tuple(Of Integer, String)
        Dim aError As New StringWriter
        Dim aOldError As TextWriter = Console.Error
        Console.SetError(aError)
        Try
            MessageBoxEx.LastMessage = Nothing
            Return Tuple.Create(FormMain.RunCli(New ObjectModel.ReadOnlyCollection(Of String)(aArgs)), aError.ToString)
        Finally
            Console.SetError(aOldError)
        End Try
    End Function
End Module
