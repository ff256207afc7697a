Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Win32

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the updater's window as the program does, on a thread of its own, and answers its modal message boxes.
''' </summary>
Friend Module Ui

    Friend Const SettingsKey As String = "SOFTWARE\Bumper.be\SimplyFact"

    ''' <summary>Runs body on a window thread, closing each message box it opens; returns their texts in order.</summary>
    Friend Function Run(ByVal body As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim failure As Exception = Nothing
        Dim worker As New Thread(
            Sub()
                Try
                    body()
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub)
        worker.SetApartmentState(ApartmentState.STA)
        worker.IsBackground = True ' a window that hangs fails its test, not the run
        Using dismiss As New System.Threading.Timer(Sub() CloseMessageBoxes(texts), Nothing, 100, 100)
            worker.Start()
            worker.Join(60000)
        End Using
        If worker.IsAlive Then Throw New TimeoutException("The window thread did not finish; message boxes: " & String.Join(" | ", texts))
        If failure IsNot Nothing Then Throw New Exception("The window thread failed", failure)
        Return texts
    End Function

    ''' <summary>Runs on a timer's thread: each box is closed on its own thread, as the download shows its boxes on another.</summary>
    Private Sub CloseMessageBoxes(ByVal texts As List(Of String))
        SyncLock texts
            Try
                For Each box As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
                    If box.GetType().Name = "MessageBoxForm" AndAlso box.Tag Is Nothing AndAlso box.IsHandleCreated Then
                        box.BeginInvoke(New MethodInvoker(AddressOf box.Close))
                        box.Tag = "closing"
                        texts.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                    End If
                Next
            Catch ex As InvalidOperationException ' a form opened or closed meanwhile: the next tick sees it
            End Try
        End SyncLock
    End Sub

    ''' <summary>Shows a new updater window, as the program's start does, and lets it load.</summary>
    Friend Function ShowWindow() As SimplyFactUpdate
        Dim window As New SimplyFactUpdate()
        window.Show()
        Application.DoEvents()
        Return window
    End Function

    Friend Function ButtonOf(ByVal window As Form, ByVal name As String) As Button
        Return CType(window.Controls(name), Button)
    End Function

    ''' <summary>Calls one of the window's own private members, as its buttons would.</summary>
    Friend Sub CallMember(ByVal window As SimplyFactUpdate, ByVal name As String)
        GetType(SimplyFactUpdate).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(window, Nothing)
    End Sub

    Friend Sub SetField(ByVal window As SimplyFactUpdate, ByVal name As String, ByVal value As Object)
        GetType(SimplyFactUpdate).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(window, value)
    End Sub

    ''' <summary>Replaces the updater's settings with the given values; Nothing leaves the key absent.</summary>
    Friend Sub WriteSettings(ByVal values As Dictionary(Of String, String))
        Registry.CurrentUser.DeleteSubKeyTree(SettingsKey, False)
        If values Is Nothing Then Return
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsKey)
            For Each pair As KeyValuePair(Of String, String) In values
                key.SetValue(pair.Key, pair.Value)
            Next
        End Using
    End Sub

    Friend Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

End Module
