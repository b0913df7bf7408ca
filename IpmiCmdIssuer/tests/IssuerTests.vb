Imports IpmiCmdIssuer
Imports Xunit

Public Class IssuerTests
    <Fact>
    Public Sub SendsRequestBytesAndBringsBackResponse()
        Dim Size As Integer = 1
        Dim Data(31) As Byte
        Data(0) = &H1
        Assert.Equal(0, New Issuer().Execute(&H4, 0, &H20, &H2D, Size, Data))
        Assert.Equal(3, Size)
        Assert.Equal(New Byte() {&H2A, &HC0, &H0}, Data.Take(Size))
    End Sub

    <Fact>
    Public Sub SendsNoRequestBytesWhenSizeIsZero()
        Dim Size As Integer = 0
        Dim Data(31) As Byte
        ' Network function 6, command 1 expects no request bytes and returns the eleven-byte
        ' device record, which starts with 20.
        Assert.Equal(0, New Issuer().Execute(&H6, 0, &H20, &H1, Size, Data))
        Assert.Equal(11, Size)
        Assert.Equal(&H20, Data(0))
    End Sub

    <Fact>
    Public Sub HandsBackErrorCodeWithNoResponseBytes()
        Dim Size As Integer = 2
        Dim Data() As Byte = {&H1, &H2}
        ' Sending two bytes where one is expected yields completion code C7 and an empty response,
        ' so Size becomes 0.
        Assert.Equal(&HC7, New Issuer().Execute(&H4, 0, &H20, &H2D, Size, Data))
        Assert.Equal(0, Size)
    End Sub
End Class
