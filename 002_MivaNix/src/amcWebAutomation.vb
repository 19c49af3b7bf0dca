' COM-visible bridge: a COM client calls PlayChannel, which raises OnPlayChannel with the same
' three arguments for .NET handlers.
Imports System
Imports System.Runtime.InteropServices

<ComVisible(true)>
Public Class amcWebAutomation
    <ComVisible(true)> 
    Sub PlayChannel(ChannelNumber as UInteger, state as String, ChannelName as String) 
        
        RaiseEvent OnPlayChannel(ChannelNumber, state, ChannelName)
    End Sub

    Event OnPlayChannel(ChannelNumber as UInteger, state as String, ChannelName as String)
 End Class
