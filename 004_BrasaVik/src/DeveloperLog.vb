' Wraps one log4net logger for the whole program. The module constructor loads the XML
' configuration file named by Strs._284, configures log4net from its root element and then fetches
' the logger that the three Log methods forward to.
Imports log4net
Imports log4net.Config
Imports System.Xml
Imports System.Reflection
Imports System.IO

Public Module DeveloperLog
    Private logger As ILog

    Sub New()
        ' Load configuration from XML file.
        Dim doc = New XmlDocument()
        doc.Load(Strs._284)
        XmlConfigurator.Configure(doc.DocumentElement)
        logger = LogManager.GetLogger(Strs._287)
    End Sub

    Public Sub LogDebug(msg As String)
        logger.Debug(msg)
    End Sub

    Public Sub LogError(msg As String)
        logger.[Error](msg)
    End Sub

    Public Sub LogInfo(msg As String)
        logger.Info(msg)
    End Sub
End Module
