''' <summary>
''' Holds the YoLink user name and password as public module strings.
''' </summary>
Module YoLinkConstant
    Public YOLINK_USER As String = "YOUR_YOLINK_USER"
    Public YOLINK_PASS As String = "YOUR_YOLINK_PASS"
End Module
