Imports System.Threading
Imports DeviceProgrammer.Core.DeviceIO

' The product manager is one instance for the whole run, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers the tests share: the product files shipped with the program, loaded once (the id list
''' refuses to load twice), and running a device job to its end.
''' </summary>
Public Module Shipped
    Public ReadOnly ProductsDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Products")
    Private loaded As Boolean

    Public Function Manager() As ProductManager
        If Not loaded Then
            ProductManager.Instance.LoadFromDirectory(ProductsDir)
            ProductManager.Instance.LoadProductIds(Path.Combine(ProductsDir, "Products.pil"))
            loaded = True
        End If
        Return ProductManager.Instance
    End Function

    ''' <summary>
    ''' Starts a job, runs the given steps meanwhile and waits for the job's completion.
    ''' </summary>
    Public Function RunToEnd(ByVal programmer As DeviceIO.DeviceProgrammer, ByVal job As Action, ByVal ParamArray meanwhile() As Action) As ProgrammingCompletedEventArgs
        Dim done As New ManualResetEventSlim()
        Dim result As ProgrammingCompletedEventArgs = Nothing
        Dim handler As EventHandler(Of ProgrammingCompletedEventArgs) = Sub(sender, e)
                                                                           result = e
                                                                           done.Set()
                                                                       End Sub
        AddHandler programmer.ProgrammingCompleted, handler
        SynchronizationContext.SetSynchronizationContext(Nothing)
        job()
        For Each stepAction As Action In meanwhile
            stepAction()
        Next
        Assert.True(done.Wait(30000), "the job did not complete")
        RemoveHandler programmer.ProgrammingCompleted, handler
        Return result
    End Function

    ''' <summary>
    ''' Copies of the data of every command of the product, in its order.
    ''' </summary>
    Public Function DataOf(ByVal product As Product) As Byte()()
        Return product.Select(Function(c) DirectCast(c.Data.Clone(), Byte())).ToArray()
    End Function

    Public Function SelectProduct(ByVal name As String, ByVal major As Integer, ByVal minor As Integer) As Product
        Manager().SelectProduct(name, New Version(major, minor))
        Return ProductManager.Instance.CurrentProduct
    End Function

    ''' <summary>
    ''' Loads a product file of the given name that holds one command, Level, with the given keys.
    ''' </summary>
    Public Sub LoadLevelProduct(ByVal name As String, ByVal ParamArray keys() As String)
        Dim fileName As String = Path.Combine(Path.GetTempPath(), name & ".pcl")
        File.WriteAllLines(fileName, {"[Level]", "type = ReadWrite", "read = 0x30"}.Concat(keys))
        Manager().LoadProduct(fileName)
    End Sub
End Module

''' <summary>
''' A socat pty pair in a folder of its own, with the device stand-in on its far end unless told
''' otherwise. The program side is Port.
''' </summary>
Public NotInheritable Class DevicePorts
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "dp-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly processes As New List(Of Process)
    Public ReadOnly Port As String = Path.Combine(dir, "port")
    Public ReadOnly DevicePort As String = Path.Combine(dir, "device")

    Public Sub New()
        Me.New(True)
    End Sub

    Friend Sub New(ByVal withStandIn As Boolean)
        Directory.CreateDirectory(dir)
        Start("socat", String.Format("pty,raw,echo=0,link={0} pty,raw,echo=0,link={1}", Port, DevicePort))
        Dim deadline As Date = Date.Now.AddSeconds(10)
        While Not (File.Exists(Port) AndAlso File.Exists(DevicePort)) AndAlso Date.Now < deadline
            Thread.Sleep(20)
        End While
        If Not withStandIn Then Return

        Dim ready As New ManualResetEventSlim()
        Dim standIn As Process = Start("mono", String.Format("""{0}"" ""{1}""", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DeviceStandIn.exe"), DevicePort))
        AddHandler standIn.OutputDataReceived, Sub(sender, e) ready.Set()
        standIn.BeginOutputReadLine()
        Assert.True(ready.Wait(20000), "the device stand-in did not start")
    End Sub

    Private Function Start(ByVal fileName As String, ByVal arguments As String) As Process
        Dim p As Process = Process.Start(New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        processes.Add(p)
        Return p
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In processes
            If Not p.HasExited Then p.Kill()
            p.WaitForExit()
        Next
        Directory.Delete(dir, True)
    End Sub
End Class
