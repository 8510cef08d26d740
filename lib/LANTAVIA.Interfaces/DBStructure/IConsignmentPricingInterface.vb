Imports LANTAVIA.Entities

Namespace Global.LANTAVIA.Interfaces

    ''' <summary>
    ''' Prices a consignment or a sales order's freight. Compiled in DBStructure, whose
    ''' clsNewPricingCodeVariables it names.
    ''' </summary>
    Public Interface IConsignmentPricingInterface
        Function Calculate(ByRef typConsignment As cls_TMS_Consignment) As Boolean
        Function Calculate(ByRef typSalesOrder As cls_SalesOrder) As Boolean
        Function GetCubicConversionUnit(ByRef typConsignment As cls_TMS_Consignment, ByVal lLineNumber As Long, ByVal typMainPricingCode As DBStructure.clsNewPricingCodeVariables) As Decimal
    End Interface

    ''' <summary>
    ''' Writes the GL distributions of the rows of a table, showing progress. Compiled in
    ''' DBStructure, which references the label control it names.
    ''' </summary>
    Public Interface IGLDistributionsInterface
        Function GenerateDistributions(ByVal dtlTable As DataTable, ByRef lstPreviewJournalIDs As List(Of Long), ByVal prgProgress As System.Windows.Forms.ProgressBar, ByVal lblProgress As LANTAVIA_DX_Controls.LANTAVIA_DX_Label, ByVal typConnection As IConnectionVars) As Boolean
        Function GenerateDistributions(ByVal dtlTable As DataTable, ByRef lstPreviewJournalIDs As List(Of Long), ByVal prgProgress As System.Windows.Forms.ProgressBar, ByVal lblProgress As System.Windows.Forms.Label, ByVal typConnection As IConnectionVars) As Boolean
    End Interface

End Namespace
