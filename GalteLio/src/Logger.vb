' Shares one R_LoggerBase, built with this class's type, through the read-only Log property.
Imports R_Common

Public Class Logger
    Private Shared loLogger As New R_LoggerBase(GetType(Logger))

    ''' <summary>
    ''' Private, so callers use Logger.Log instead of creating instances.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Log As R_LoggerBase
        Get
            Return loLogger
        End Get
    End Property
End Class
