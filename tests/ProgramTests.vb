' Each test runs the program through its own entry point, on a thread of its own, with COM6 in the
' current folder on the device stand-in (stubs/device); the test plays the device at its other end.
Public Class ProgramTests
    Implements IDisposable

    Private ReadOnly program As New Thread(Sub() GetType(Form1).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}}))
    Private ReadOnly form As Form1

    Public Sub New()
        program.SetApartmentState(ApartmentState.STA)
        program.Start()
        Dim deadline = Date.Now.AddSeconds(20)
        Do Until Date.Now > deadline OrElse (form IsNot Nothing AndAlso form.m_CommPort IsNot Nothing AndAlso form.m_CommPort.IsOpen)
            Thread.Sleep(20)
            form = Application.OpenForms.OfType(Of Form1)().FirstOrDefault()
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not form.IsDisposed Then form.Invoke(New MethodInvoker(AddressOf form.Close))
        program.Join()
    End Sub

    ' Opens the device's end and sends what is given, once COM6 holds it all.
    Private Function Device(Optional ByVal sent As String = "") As IO.Ports.SerialPort
        Dim port As New IO.Ports.SerialPort("device") With {.ReadTimeout = 5000}
        port.Open()
        port.Write(sent)
        Dim deadline = Date.Now.AddSeconds(5)
        Do Until form.m_CommPort.BytesToRead = sent.Length OrElse Date.Now > deadline
            Thread.Sleep(20)
        Loop
        Return port
    End Function

    <Fact>
    Public Sub StartOpensWindowAndCom6()
        Assert.True(form.Visible)
        Assert.True(form.m_CommPort.IsOpen)
        Assert.Equal("COM6", form.m_CommPort.PortName)
        Assert.Equal(19200, form.m_CommPort.BaudRate)
        Assert.Equal(IO.Ports.Parity.None, form.m_CommPort.Parity)
        Assert.Equal(IO.Ports.StopBits.One, form.m_CommPort.StopBits)
    End Sub

    <Fact>
    Public Sub EachClickSendsWorkAndLineFeed()
        Using port = Device()
            form.Invoke(New MethodInvoker(AddressOf form.Button1.PerformClick))
            form.Invoke(New MethodInvoker(AddressOf form.Button1.PerformClick))
            Dim read(9) As Byte
            Dim count = 0
            Do While count < read.Length
                count += port.Read(read, count, read.Length - count)
            Loop
            Assert.Equal("Work" & vbLf & "Work" & vbLf, Text.Encoding.ASCII.GetString(read))
        End Using
    End Sub

    <Fact>
    Public Sub WhatTheDeviceSendsAtOnceAppearsInTextBox1()
        Using port = Device("Hi")
            ' Raised once, from this thread, as the framework would from a port thread.
            Start.RaiseDataReceived(form.m_CommPort)
            Assert.Equal("Hi", form.Invoke(New Func(Of String)(Function() form.TextBox1.Text)))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingWindowClosesPortAndEndsProgram()
        Dim port = form.m_CommPort
        form.Invoke(New MethodInvoker(AddressOf form.Close))
        Assert.True(program.Join(10000))
        Assert.True(form.IsDisposed)
        Assert.False(port.IsOpen)
    End Sub

    <Fact>
    Public Sub ClosingWindowWhileDataArrivesNeitherHangsNorThrows()
        Using port = Device("Hi")
            Dim fault As Exception = Nothing
            ' The port thread raises DataReceived while the window is busy, and the window then closes.
            Dim reader As New Thread(Sub()
                                         Try
                                             Start.RaiseDataReceived(form.m_CommPort)
                                         Catch ex As Exception
                                             fault = ex
                                         End Try
                                     End Sub)
            form.Invoke(New MethodInvoker(Sub()
                                              reader.Start()
                                              Thread.Sleep(500)
                                              form.Close()
                                          End Sub))
            Assert.True(reader.Join(5000))
            Assert.True(program.Join(10000))
            Assert.Null(fault)
        End Using
    End Sub
End Class
