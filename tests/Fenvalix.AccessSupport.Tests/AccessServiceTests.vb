Imports DevExpress.Mvvm
Imports Fenvalix.AccessSupport
Imports Fenvalix.Common
Imports Xunit

' ConvertFenvalixVer1DB decides between error prompts, warning prompts and success from the flags
' the service raises while it hears the conversion's messages.
Public Class AccessServiceTests
    ''' <summary>
    ''' The tests only send messages on the process-wide Messenger.Default, so the flags on the
    ''' service can change only through what it hears there.
    ''' </summary>
    Private Shared Sub Send(action As EConvMsgType, priority As ELogPriority)
        Messenger.Default.Send(New UpgradeStatusMessage With {.Action = action, .TypeMessage = priority})
    End Sub

    <Fact>
    Public Sub UpgradeMessagesRaiseTheMatchingFlags()
        Dim svc As New AccessService(Nothing)
        Try
            Send(EConvMsgType.cvLog, ELogPriority.Information)
            Assert.True(svc.pSuccessfulFlag)
            Assert.False(svc.pWarningFlag Or svc.pErrorFlag)
            ' Neither a cvError action with Information priority nor an Error priority on a
            ' cvBeginTask message raises a flag, so no single field decides on its own.
            Send(EConvMsgType.cvError, ELogPriority.Information)
            Send(EConvMsgType.cvBeginTask, ELogPriority.Error)
            Assert.False(svc.pWarningFlag Or svc.pErrorFlag)
            ' Warning priority on a cvError message raises the warning flag and leaves the error
            ' flag down.
            Send(EConvMsgType.cvError, ELogPriority.Warning)
            Assert.True(svc.pWarningFlag)
            Assert.False(svc.pErrorFlag)
            ' Error priority on a cvLog message raises the error flag.
            Send(EConvMsgType.cvLog, ELogPriority.Error)
            Assert.True(svc.pErrorFlag)
        Finally
            ' Unregistering in Finally keeps this instance from hearing messages that later tests
            ' send on the shared messenger.
            Messenger.Default.Unregister(svc)
        End Try
    End Sub

    <Fact>
    Public Sub MediaErrorsAreLoggedAsInformation()
        Dim svc As New AccessService(Nothing)
        Try
            ' A media error leaves the service reporting success, with neither the warning nor the
            ' error flag raised.
            Messenger.Default.Send(New MediaErrorMessage With {.ErrorMessage = "Thumbnail cannot be generated"})
            Assert.True(svc.pSuccessfulFlag)
            Assert.False(svc.pWarningFlag Or svc.pErrorFlag)
        Finally
            Messenger.Default.Unregister(svc)
        End Try
    End Sub
End Class
