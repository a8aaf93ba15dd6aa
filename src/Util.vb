' The two ends of the HomeSeer connection that the start sets up and the plug-in calls.
Module Util
    Public hs As HomeSeerAPI.IHSApplication
    Public callback As HomeSeerAPI.IAppCallbackAPI
End Module
