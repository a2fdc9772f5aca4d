Imports System.Net
Imports Xunit

' Requests the page from the host that scripts/test.sh starts.
Public Class PageTests

    <Fact>
    Public Sub ThePageShowsBill163()
        Dim html = New WebClient().DownloadString("http://127.0.0.1:8080/shopaid/PelroNo.aspx")

        Assert.Contains("<div>GRG/163</div>", html)
        Assert.Contains("<div>M/s. Sree Lakshmi Textiles<br />22 Big Bazaar Street<br />", html)
        Assert.Contains("<div>GX-101</div></td><td><div>Shirt</div></td><td><div></div></td><td><div>3/2</div>", html)
        Assert.Contains("<div>6136.00</div>", html)
        Assert.Contains("<img src=""/shopaid/logo/MirevioSonsGarments/GALVONEXLogo4WS.jpg"" />", html)
    End Sub

End Class
