Namespace Global.MELRADEXCommonLib
    ''' <summary>Markup extension that gives the text of catalogue message MsgID: {MELRADEX:MELRADEXMsg MsgID=n}.</summary>
    Public Class MELRADEXMsg
        Inherits System.Windows.Markup.MarkupExtension

        Public Property MsgID As Integer

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return MELRADEXMsgManager4.MELRADEX_Msg(MsgID)
        End Function
    End Class
End Namespace
