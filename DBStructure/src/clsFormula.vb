' Loads formulas and resolves them for search boxes. GetVALLATRO_Formula runs a caller-supplied
' WHERE clause and fills the header from the first row. On request it then appends lines through
' clsFormulaLine and costs through clsFormulaCost, reading each row by row from the DataView those
' classes return. The ID overload only wraps the condition version with a parameter named
' @FormulaID, and GetDetails queries through the handler's DatabaseObject, filling its ByRef
' arguments only on a unique match.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection
Imports CentralHandlerLibrary
Imports AdvancedTextBox

''' <summary>
''' Formulas (recipes) of the batch manufacturing ([VALLATRO_Formula]: ID, Code, Description,
''' BaseQty in UOMID), with their lines (clsFormulaLine) and costs (clsFormulaCost).
''' </summary>
Public Class clsFormula
    Implements iGetDetails

    ''' <summary>
    ''' The first formula that sCondition (" WHERE ...") selects, or an empty one; bLoadLines adds
    ''' its lines (with the country of origin when bGetCountryOrigin), bLoadCosts its costs.
    ''' </summary>
    Public Shared Function GetVALLATRO_Formula(ByVal sCondition As String, ByVal typConnection As IConnectionVars, ByVal bLoadLines As Boolean, ByVal bLoadCosts As Boolean, Optional ByVal bGetCountryOrigin As Boolean = False, Optional ByVal htParameters As Hashtable = Nothing) As cls_VALLATRO_Formula
        Dim typFormula As New cls_VALLATRO_Formula
        Try
            ' sCondition is appended verbatim after the table name, so it must begin with WHERE or
            ' be empty; ISNULL turns a NULL BaseQty or UOMID into 0 so the CDec and CLng below
            ' never meet DBNull.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [ID], [Code], ISNULL([BaseQty],0) AS [BaseQty], ISNULL([UOMID],0) AS [UOMID] FROM [VALLATRO_Formula] " & sCondition, "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Only the first row is read; with no ORDER BY, a condition matching several
                    ' formulas yields whichever row the database returns first.
                    With dtsDataset.Tables(0).Rows(0)
                        typFormula.ID = CLng(.Item("ID"))
                        typFormula.Code = .Item("Code").ToString
                        typFormula.BaseQty = CDec(.Item("BaseQty"))
                        typFormula.UOMID = CLng(.Item("UOMID"))
                    End With
                    If bLoadLines Then
                        ' Lines are added in the DataView's order, each populated from its row
                        ' index in that view; costs below follow the same pattern.
                        Dim dtvLines As DataView = clsFormulaLine.GetFormulaLines(typFormula.ID, 0, False, bGetCountryOrigin, typConnection)
                        For iRow As Integer = 0 To dtvLines.Count - 1
                            typFormula.FormulaLines.Add(clsFormulaLine.Populate_VALLATRO_FormulaLine(dtvLines, typConnection, iRow))
                        Next
                    End If
                    If bLoadCosts Then
                        Dim dtvCosts As DataView = clsFormulaCost.GetFormulaCosts(typFormula.ID, typConnection)
                        For iRow As Integer = 0 To dtvCosts.Count - 1
                            typFormula.FormulaCosts.Add(clsFormulaCost.Populate_VALLATRO_FormulaCost(dtvCosts, typConnection, iRow))
                        Next
                    End If
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFormula
    End Function

    Public Shared Function GetVALLATRO_Formula(ByVal lFormulaID As Long, ByVal typConnection As IConnectionVars, ByVal bLoadLines As Boolean, ByVal bLoadCosts As Boolean, Optional ByVal bGetCountryOrigin As Boolean = False) As cls_VALLATRO_Formula
        ' The parameter name @FormulaID must match the text of the condition, because the
        ' condition overload hands htParameters straight to GetDataSet.
        Return GetVALLATRO_Formula(" WHERE [ID] = @FormulaID", typConnection, bLoadLines, bLoadCosts, bGetCountryOrigin, New Hashtable From {{"@FormulaID", lFormulaID}})
    End Function

    ''' <summary>
    ''' Looks a formula up by ID, Code or Description. On exactly one match it fills lID, sCode and
    ''' sDescription and returns True.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = " SELECT [ID], [Code], [Description] FROM [VALLATRO_Formula] "
            ' The WHERE clause picks the search field; any other eSearchField value returns False
            ' without querying.
            Select Case eSearch
                Case eSearchField.ID
                    sSQL &= " WHERE [ID] = @ID"
                Case eSearchField.Code
                    sSQL &= " WHERE [Code] = @Code"
                Case eSearchField.Description
                    sSQL &= " WHERE [Description] = @Description"
                Case Else
                    Return False
            End Select
            ' All three parameters are always supplied even though the WHERE uses only one;
            ' If(..., "") keeps a Nothing code or description from being passed as a null value.
            Dim dtsDataSet As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL, "Table", New Hashtable From {{"@ID", lID}, {"@Code", If(sCode, "")}, {"@Description", If(sDescription, "")}})
            ' An empty result matches neither case and falls through to Return False, as does an
            ' error once it is logged.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' A code or description found more than once fills nothing in.
                    If dtsDataSet.Tables(0).Rows.Count > 1 Then Return False
                    lID = CLng(dtsDataSet.Tables(0).Rows(0)("ID"))
                    sCode = dtsDataSet.Tables(0).Rows(0)("Code").ToString
                    sDescription = dtsDataSet.Tables(0).Rows(0)("Description").ToString
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
