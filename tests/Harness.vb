Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms
Imports ExcelDna.Integration

''' <summary>
''' Runs test bodies on one long-lived thread (the add-in keeps module-level forms created on first
''' use), answers the add-in's message boxes, and zips the sample archive.
''' </summary>
Friend Module Harness
    Private ReadOnly work As New BlockingCollection(Of Action)
    Private worker As Thread

    ''' <summary>Excel's Application as the add-in gets it.</summary>
    Public ReadOnly Property Excel As Object
        Get
            Return ExcelDnaUtil.Application
        End Get
    End Property

    ''' <summary>Runs body on the one UI thread and rethrows what it threw.</summary>
    Public Sub OnUiThread(body As Action)
        SyncLock work
            If worker Is Nothing Then
                worker = New Thread(Sub()
                                        For Each item In work.GetConsumingEnumerable()
                                            item()
                                        Next
                                    End Sub)
                worker.IsBackground = True
                worker.SetApartmentState(ApartmentState.STA)
                worker.Start()
            End If
        End SyncLock
        Dim failure As Exception = Nothing
        Dim done As New ManualResetEventSlim()
        work.Add(Sub()
                     Try
                         body()
                     Catch ex As Exception
                         failure = ex
                     Finally
                         For Each f In System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToList()
                             If f.GetType().Name <> "progressBox" Then f.Close()
                         Next
                         done.Set()
                     End Try
                 End Sub)
        If Not done.Wait(TimeSpan.FromMinutes(5)) Then Throw New TimeoutException("test body did not finish")
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>
    ''' Runs job on the calling (UI) thread, closing each message box it shows; gives the boxes'
    ''' "title: text" in the order shown.
    ''' </summary>
    Public Function Answering(job As Action) As List(Of String)
        Dim seen As New List(Of String)
        Dim textField = GetType(MessageBox).Assembly.GetType("System.Windows.Forms.MessageBox+MessageBoxForm") _
            .GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each f In System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToList()
                                       If f.GetType().Name = "MessageBoxForm" AndAlso f.Visible Then
                                           seen.Add(f.Text & ": " & CStr(textField.GetValue(f)))
                                           f.Close()
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            job()
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
        Return seen
    End Function

    ''' <summary>
    ''' The sample course archive zipped afresh into a temporary folder; the path as Excel gives it.
    ''' edit, if given, turns each file's name and text into the text zipped.
    ''' </summary>
    Public Function SampleArchive(Optional leaveOut As String = Nothing, Optional edit As Func(Of String, String, String) = Nothing) As String
        Dim source As String = Path.Combine(Path.GetDirectoryName(GetType(Harness).Assembly.Location), "data", "archive")
        Dim dir As String = Path.Combine(Path.GetTempPath(), "latool-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim zip As String = Path.Combine(dir, "course.zip")
        Using archive = ZipFile.Open(zip, ZipArchiveMode.Create)
            For Each file In Directory.GetFiles(source)
                Dim name As String = Path.GetFileName(file)
                If name = leaveOut Then Continue For
                Dim text As String = IO.File.ReadAllText(file)
                Using writer As New StreamWriter(archive.CreateEntry(name).Open())
                    writer.Write(If(edit Is Nothing, text, edit(name, text)))
                End Using
            Next
        End Using
        Return zip.Replace("/", "\")
    End Function
End Module
