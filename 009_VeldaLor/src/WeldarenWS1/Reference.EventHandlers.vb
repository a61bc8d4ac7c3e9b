' Declares the callback signatures for the web service's asynchronous calls finishing; each
' delegate takes the sender and the completed-event arguments of its own operation, so a handler
' for one call cannot be attached to another call's event.
Option Compare Text
Option Strict Off
Option Explicit On

Namespace WeldarenWS1

    Public Delegate Sub PreAuthCompletedEventHandler(ByVal sender As Object, ByVal e As PreAuthCompletedEventArgs)
    Public Delegate Sub AuthRequestCompletedEventHandler(ByVal sender As Object, ByVal e As AuthRequestCompletedEventArgs)
    Public Delegate Sub PostDocCompletedEventHandler(ByVal sender As Object, ByVal e As PostDocCompletedEventArgs)
    Public Delegate Sub ProcessRequestCompletedEventHandler(ByVal sender As Object, ByVal e As ProcessRequestCompletedEventArgs)
    Public Delegate Sub WriteAuthReqXMLCompletedEventHandler(ByVal sender As Object, ByVal e As WriteAuthReqXMLCompletedEventArgs)
    Public Delegate Sub WriteAuthReqXMLwithPointsCompletedEventHandler(ByVal sender As Object, ByVal e As WriteAuthReqXMLwithPointsCompletedEventArgs)
    Public Delegate Sub PostCustomDocCompletedEventHandler(ByVal sender As Object, ByVal e As PostCustomDocCompletedEventArgs)

End Namespace
