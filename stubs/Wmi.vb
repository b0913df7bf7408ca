' Stand-in for Windows WMI (namespace root\WMI, class microsoft_ipmi) and the BMC behind it, for
' machines that have neither. IpmiCmdIssuer.vbproj compiles it in only off Windows; its GetObject
' is found before the Microsoft.VisualBasic one. It holds just the members that Issuer.vb calls.
Friend Module Wmi
    Public Function GetObject(PathName As String) As Object
        If String.Equals(PathName, "Winmgmts:root\WMI", StringComparison.OrdinalIgnoreCase) Then Return New WmiService()
        Throw New Exception("Cannot create ActiveX component.")
    End Function
End Module

Friend Class WmiService
    Public Function [Get](ClassName As String) As Object
        Return IpmiClass(ClassName)
    End Function

    Public Function InstancesOf(ClassName As String) As Object
        Return New Object() {IpmiClass(ClassName)}
    End Function

    Private Function IpmiClass(ClassName As String) As MicrosoftIpmi
        If String.Equals(ClassName, "microsoft_ipmi", StringComparison.OrdinalIgnoreCase) Then Return New MicrosoftIpmi()
        Throw New Exception("Not found")
    End Function
End Class

' Serves as both the class object and its one instance.
Friend Class MicrosoftIpmi
    ' The stand-in BMC's Get Device ID record and its sensors' Get Sensor Reading bytes.
    Private Shared ReadOnly DeviceId As Byte() = {&H20, &H1, &H1, &H0, &H2, &HBF, &H0, &H0, &H0, &H1, &H0}
    Private Shared ReadOnly Sensors As New Dictionary(Of Byte, Byte()) From {
        {&H1, {&H2A, &HC0, &H0}}, {&H2, {&H5B, &HC0, &H0}}, {&H30, {&HA0, &HC0, &H0}}}

    Public Function Methods_(MethodName As String) As Object
        Return Me
    End Function

    Public ReadOnly Property InParameters As InParameters
        Get
            Return New InParameters()
        End Get
    End Property

    Public Function ExecMethod_(MethodName As String, Request As InParameters) As OutParameters
        Dim Expected As Integer
        If Request.NetworkFunction = &H6 AndAlso Request.Command = &H1 Then
            Expected = 0
        ElseIf Request.NetworkFunction = &H4 AndAlso Request.Command = &H2D Then
            Expected = 1
        Else
            Return New OutParameters(&HC1, {})
        End If
        If Request.RequestDataSize <> Expected Then Return New OutParameters(&HC7, {})
        If Expected = 0 Then Return New OutParameters(0, DeviceId)
        Dim Reading As Byte() = Nothing
        If Sensors.TryGetValue(Request.RequestData(0), Reading) Then Return New OutParameters(0, Reading)
        Return New OutParameters(&HCB, {})
    End Function
End Class

Friend Class InParameters
    Public NetworkFunction, Lun, ResponderAddress, Command As Byte
    Public RequestDataSize As Integer
    Public RequestData As Byte()
End Class

Friend Class OutParameters
    Public CompletionCode As Byte
    Public ResponseDataSize As Integer
    Public ResponseData As Byte()

    Public Sub New(Code As Byte, Data As Byte())
        CompletionCode = Code
        ResponseDataSize = Data.Length
        ResponseData = Data
    End Sub
End Class
