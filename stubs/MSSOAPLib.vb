' Stand-in for the SOAP Toolkit's COM client (MSSOAPLib): GaldaLio declares a SoapClient and never calls it.
Namespace MSSOAPLib
    Public Class SoapClient
    End Class
End Namespace
