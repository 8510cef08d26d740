Imports LANTAVIA.Interfaces
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Services

''' <summary>
''' The scheduler services the production schedule calendar (clsProdScheduleCalendar) puts in place
''' of the scheduler's own: header captions, header tool tips and date navigation. Each keeps the
''' scheduler's service it replaces. The scheduler stand-in draws no headers and has no navigation
''' buttons, so its service interfaces ask for nothing more.
''' </summary>
Public Class clsProdSchedule_Services

    Public Class CustomHeaderCaptionService
        Implements IHeaderCaptionService

        Private ReadOnly _DefaultService As IHeaderCaptionService
        Private ReadOnly _typConnection As IConnectionVars
        Public _XtraScheduler As SchedulerControl

        Public Sub New(ByVal DefaultService As IHeaderCaptionService, ByVal typConnection As IConnectionVars)
            _DefaultService = DefaultService
            _typConnection = typConnection
        End Sub
    End Class

    Public Class CustomHeaderToolTipService
        Implements IHeaderToolTipService

        Private ReadOnly _DefaultService As IHeaderToolTipService

        Public Sub New(ByVal DefaultService As IHeaderToolTipService)
            _DefaultService = DefaultService
        End Sub
    End Class

    Public Class CustomDateTimeNavigationService
        Implements IDateTimeNavigationService

        Private ReadOnly _XtraScheduler As SchedulerControl
        Private ReadOnly _typConnection As IConnectionVars

        Public Sub New(ByVal XtraScheduler As SchedulerControl, ByVal typConnection As IConnectionVars)
            _XtraScheduler = XtraScheduler
            _typConnection = typConnection
        End Sub
    End Class

End Class
