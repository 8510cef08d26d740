namespace LANTAVIA.Enums
{
    /// <summary>
    /// Kind of a line in the stock forecast summary table (its LineType column).
    /// </summary>
    public enum StockForecastSummaryType
    {
        CalcForecast = 1
    }
}
