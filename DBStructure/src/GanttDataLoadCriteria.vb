''' <summary>
''' Holds the settings for one Gantt data load: a From/To range, a visible day and flags paired with
''' Loaded counterparts, three DataSets created empty with each instance, and paired lists of batch
''' card status and work centre IDs.
''' </summary>
Public Class GanttDataLoadCriteria
        Public From As DateTime
        Public [To] As DateTime
    Public ForceReload As Boolean
    Public VisibleDay As DateTime
        Public LoadedFrom As DateTime
        Public LoadedTo As DateTime
    Public LoadCompletionInfo As Boolean
    Public LoadedCompletionInfo As Boolean
    Public LoadDependencies As Boolean
    Public LoadedDependencies As Boolean
    Public dtsBCSchedules As New DataSet
    Public dtsWCResource As New DataSet
    Public dtsDependencies As New DataSet

    Public LoadBatchCardStatus As New List(Of Long)
        Public LoadedBatchCardStatus As New List(Of Long)
        Public LoadWorkCentres As New List(Of Long)
        Public LoadedWorkCentres As New List(Of Long)

    End Class
