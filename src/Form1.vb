Public Class Form1

    Private Delegate Sub StDelegate(ByVal Info As Object, ByVal value As String)

    Private Sub Form1_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        m_CommPort.Close()
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_CommPort = New IO.Ports.SerialPort
        m_CommPort.PortName = "COM6"
        m_CommPort.Parity = IO.Ports.Parity.None
        m_CommPort.BaudRate = 19200
        m_CommPort.StopBits = IO.Ports.StopBits.One
        m_CommPort.Open()
    End Sub

    Private Sub m_CommPort_DataReceived( _
        ByVal sender As Object, _
        ByVal e As System.IO.Ports.SerialDataReceivedEventArgs _
    ) Handles m_CommPort.DataReceived

        Dim Val As Byte

        ' DataReceived is raised on a port thread, and each event reads every character waiting. A character
        ' code above 255 makes CByte throw OverflowException.
        Do While m_CommPort.BytesToRead > 0
            Val = CByte(m_CommPort.ReadChar())

            Call SetText(Me, Chr(Val))
        Loop


    End Sub


    Private Sub SetText(ByVal Info As Object, ByVal value As String)
        If Info.InvokeRequired Then
            'If an Invoke is required, then we probably need to thread to the
            'Asynchronous thread
            Dim d As New StDelegate(AddressOf SetText)
            ' BeginInvoke hands the text to the UI thread without waiting, so closing the window never blocks the reading thread.
            Info.BeginInvoke(d, New Object() {Info, value})
        Else
            Me.TextBox1.Text += value
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' WriteLine appends the port's NewLine, which is a line feed by default.
        m_CommPort.WriteLine("Work")
    End Sub
End Class
