namespace LANTAVIA.Enums.Dashboard
{
    /// <summary>
    /// Members have implicit values from 0; reordering changes any stored values.
    /// </summary>
    public enum ChartDataType
    {
        ConsignmentStatus,
        ConsignmentsDeliveredByDay,
        CompletedManifestsByDay,
        ConsignmentsCreatedByDay
    }

    public enum ChartType
    {
        PieChart,
        BarChart,
        LineChart
    }

    public enum CounterType
    {
        DeliveredConsignments,
        CancelledConsignments,
        TotalConsignments,
        CompletedManifests
    }

    public enum TileSize
    {
        /// <summary>
        /// Values equal a column span; Col12 is the widest.
        /// </summary>
        Col3 = 3,
        // A third of the row: the default width of a dashboard tile.
        Third = 4,
        Col6 = 6,
        Col9 = 9,
        Col12 = 12
    }
}
