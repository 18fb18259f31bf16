Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs Form1 as the program does: the port stored in the registry, the form shown so Form1_Load
''' listens, real decode datagrams sent to it on 127.0.0.1, and the message loop pumped by hand.
''' Message boxes are closed from a timer and their texts kept in Messages.
''' </summary>
Public Class FormDriver
    Implements IDisposable

    Public Const KeyPath As String = "Software\SYDARA\QTH_Checker"
    Public Form As Form1
    Public ReadOnly Port As Integer
    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly boxCloser As New Timer With {.Interval = 50}

    Public Sub New(Optional withPort As Boolean = True)
        Registry.CurrentUser.DeleteSubKeyTree(KeyPath, False)
        If withPort Then
            Using probe As New UdpClient(0)
                Port = CType(probe.Client.LocalEndPoint, IPEndPoint).Port
            End Using
            Registry.CurrentUser.CreateSubKey(KeyPath).SetValue("Port", Port.ToString())
        End If
        AddHandler boxCloser.Tick, AddressOf CloseMessageBoxes
        boxCloser.Start()
        Restart()
    End Sub

    ''' <summary>Closes the form, as the user would, if one is open, and starts a new one.</summary>
    Public Sub Restart()
        If Form IsNot Nothing Then Form.Close()
        Form = New Form1()
        Form.Show()
        Application.DoEvents()
    End Sub

    Private Sub CloseMessageBoxes(sender As Object, e As EventArgs)
        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
            Dim text As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text IsNot Nothing Then
                Messages.Add(CStr(text.GetValue(box)))
                box.Close()
            End If
        Next
    End Sub

    Public Function Ctl(Of T As Control)(name As String) As T
        Return CType(Form.Controls(name), T)
    End Function

    Public Function Lines(name As String) As String()
        Return Ctl(Of RichTextBox)(name).Lines.Where(Function(l) l <> "").ToArray()
    End Function

    ''' <summary>Sends a decode datagram as the FT8 programs do (big-endian fields).</summary>
    Public Sub Send(message As String, Optional id As String = "WSJT-X", Optional df As Integer = 1500)
        Dim data As New MemoryStream()
        Dim int32 = Sub(v As Long) data.Write(BitConverter.GetBytes(CUInt(v And &HFFFFFFFFL)).Reverse().ToArray(), 0, 4)
        Dim text = Sub(s As String)
                       Dim bytes As Byte() = Encoding.UTF8.GetBytes(s)
                       int32(bytes.Length)
                       data.Write(bytes, 0, bytes.Length)
                   End Sub
        int32(&HADBCCBDAL) : int32(2) : int32(2) : text(id)
        data.WriteByte(1) : int32(0) : int32(-10) : data.Write(New Byte(7) {}, 0, 8) : int32(df)
        text("~") : text(message)
        data.WriteByte(0) : data.WriteByte(0)
        Using sender As New UdpClient()
            sender.Send(data.ToArray(), CInt(data.Length), "127.0.0.1", Port)
        End Using
    End Sub

    ''' <summary>Pumps the message loop until done is true, or for a second when done is Nothing.</summary>
    Public Sub Pump(Optional done As Func(Of Boolean) = Nothing)
        Dim watch = Diagnostics.Stopwatch.StartNew()
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
            If done IsNot Nothing AndAlso done() Then Return
        Loop While watch.ElapsedMilliseconds < If(done Is Nothing, 1000, 5000)
        If done IsNot Nothing Then Assert.True(done(), "the form did not show it in time")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Close()
        boxCloser.Dispose()
    End Sub
End Class
