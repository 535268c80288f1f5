Imports System.Net

''' <summary> 
''' Custom WebClient with default timeout set 
''' </summary> 
Public Class WebClientWithTimeout
    Inherits WebClient

    Property Timeout() As Integer

    ''' <summary> 
    ''' Initializes a new instance of the WebClientWithTimeout class. Default timout 10 seconds
    ''' </summary> 
    Public Sub New()
        ' The timeout is in milliseconds, so 10000 is 10 seconds.
        Me.New(10000)
    End Sub

    ''' <summary> 
    ''' Initializes a new instance of the WebClientWithTimeout class 
    ''' </summary> 
    Public Sub New(ByVal timeout As Integer)
        Me.Timeout = timeout
    End Sub

    ''' <summary> 
    ''' Returns a .NET Framework WebRequest object for the specified resource. 
    ''' </summary> 
    Protected Overrides Function GetWebRequest(ByVal address As System.Uri) As System.Net.WebRequest
        Dim result = MyBase.GetWebRequest(address)
        If result IsNot Nothing Then
            ' The timeout is copied onto each request as it is created, so changing Timeout
            ' affects later requests only.
            result.Timeout = Me.Timeout
        End If

        Return result
    End Function
End Class
