''' <summary>
''' Sends one IPMI request through the WMI microsoft_ipmi class's RequestResponse method and copies
''' the reply back into the caller's Data and Size, returning the completion code.
''' </summary>
Public Class Issuer
    Public Function Execute(ByVal NetFn As Byte, ByVal Lun As Byte, ByVal Addr As Byte, ByVal Command As Byte, ByRef Size As Integer, ByRef Data() As Byte) As Integer
        Dim Bridge, inPara, outPara, ipmiInstance, ipmiObj, Method As Object

        Bridge = GetObject("Winmgmts:root\WMI")
        Method = Bridge.Get("microsoft_ipmi")

        ' When several instances are enumerated, the last one is kept; with none, ipmiInstance
        ' stays Nothing.
        For Each ipmiObj In Bridge.instancesof("microsoft_ipmi")
            ipmiInstance = ipmiObj
        Next
        If ipmiInstance Is Nothing Then Throw New InvalidOperationException("No IPMI device was found.")

        ' Input parameters come from the class definition, while ExecMethod_ runs on the chosen
        ' instance.
        inPara = Method.Methods_("RequestResponse").inParameters
        inPara.NetworkFunction = NetFn
        inPara.Lun = Lun
        inPara.ResponderAddress = Addr
        inPara.Command = Command
        inPara.RequestDatasize = Size

        Dim i As Object
        ' Size must not exceed Data's length; for example, Size 3 sends Data(0) to Data(2).
        Dim ReqDat(0 To inPara.RequestDatasize - 1) As Byte
        For i = 0 To inPara.RequestDatasize - 1
            ReqDat(i) = Data(i)
        Next
        inPara.RequestData = ReqDat
        outPara = ipmiInstance.ExecMethod_("RequestResponse", inPara)

        Size = outPara.ResponseDataSize
        ' The response overwrites Data in place, so Data needs at least ResponseDataSize elements.
        For i = 0 To outPara.ResponseDataSize - 1
            Data(i) = outPara.ResponseData(i)
        Next

        Size = outPara.ResponseDataSize
        Return outPara.CompletionCode

    End Function
End Class
