' Stand-in for a part of the host: Windows raises SerialPort.DataReceived on a port thread when
' characters arrive, and Debian's Mono never does. This start runs the program through its own entry
' point and, on a thread of its own, raises DataReceived on the port that Form1 has open, through
' Mono's own SerialPort.OnDataReceived, once each time new characters have arrived.
Public Module Start

    <STAThread>
    Public Sub Main(ByVal args As String())
        Dim pump As New Threading.Thread(AddressOf RaiseOnArrival) With {.IsBackground = True}
        pump.Start()
        GetType(WindowsApplication1.Form1).Assembly.EntryPoint.Invoke(Nothing, New Object() {args})
    End Sub

    Private Sub RaiseOnArrival()
        Dim left = 0
        Do
            Threading.Thread.Sleep(20)
            Dim form = System.Windows.Forms.Application.OpenForms.OfType(Of WindowsApplication1.Form1)().FirstOrDefault()
            If form Is Nothing OrElse form.m_CommPort Is Nothing OrElse Not form.m_CommPort.IsOpen Then Continue Do
            If form.m_CommPort.BytesToRead > left Then RaiseDataReceived(form.m_CommPort)
            left = form.m_CommPort.BytesToRead
        Loop
    End Sub

    ' Raises DataReceived once, with SerialData.Chars, on the calling thread.
    Public Sub RaiseDataReceived(ByVal port As IO.Ports.SerialPort)
        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim args = Activator.CreateInstance(GetType(IO.Ports.SerialDataReceivedEventArgs), flags, Nothing, New Object() {IO.Ports.SerialData.Chars}, Nothing)
        GetType(IO.Ports.SerialPort).GetMethod("OnDataReceived", flags, Nothing, New Type() {args.GetType()}, Nothing).Invoke(port, New Object() {args})
    End Sub
End Module
