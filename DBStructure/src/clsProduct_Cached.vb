' Memoizes product lookups in string-keyed Hashtables so that repeated requests for the same code,
' product/UOM pair or product type are fetched only once. The class and UOM tables belong to each
' instance, while the two product-type tables are Shared across all instances. Each result is
' stored as returned and reused until Dispose; only an entry that is Nothing triggers a new fetch.
Option Explicit On

Imports System.Collections.Concurrent
Imports LANTAVIA.Entities, LANTAVIA.Interfaces
Imports CentralHandlerLibrary.cls_ErrorHandler
Imports CentralHandlerLibrary.IHandler

Public Class clsProduct_Cached
   Implements IDisposable

   Private _hstClass As New Hashtable
   Private _hstUOM As New Hashtable

#Region "STATIC"

   Shared _hstProductType As New Hashtable

   ''' <summary>
   ''' The key is the lowercased code, so codes that differ only in case share one entry. The query
   ''' uses sCode as passed, so the first caller's casing decides what gets stored. The lookup is
   ''' limited to rows with PrincipalID = -1.
   ''' </summary>
   Public Function GetClass_NoPrincipal(ByVal sCode As String, ByVal typConnection As IConnectionVars) As cls_Product

      Dim typProduct As New cls_Product

      Try

         Dim sKey As String = ""

         sKey = sCode.ToLower
         If IsNothing(_hstClass(sKey)) = True Then
            typProduct = clsProduct.GetProduct(typConnection, " WHERE PrincipalID = -1 AND [Code] = " & typConnection.dbcConnector.Str2SQL(sCode), False, False)
            _hstClass(sKey) = typProduct
         Else
            typProduct = _hstClass(sKey)
         End If

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try

      Return typProduct

   End Function

   ''' <summary>
   ''' The key joins both IDs with a dot; product 42 and UOM 3 give "42.3". The return value is
   ''' assigned only on success, so an exception leaves the Long default of 0.
   ''' </summary>
   Public Function GetProdAltUOMID_NoPrincipal(ByVal lProductID As Long, ByVal lUOMID As Long, ByVal typConnection As IConnectionVars) As Long

      Dim typProdAltUOM As cls_ProdAltUOM

      Try

         Dim sKey As String = ""

         sKey = CStr(lProductID) & "." & CStr(lUOMID)
         If IsNothing(_hstUOM(sKey)) = True Then
            typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, -1, lProductID, lUOMID)
            _hstUOM(sKey) = typProdAltUOM
         Else
            typProdAltUOM = _hstUOM(sKey)
         End If

         GetProdAltUOMID_NoPrincipal = typProdAltUOM.ID

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try

   End Function

#End Region

#Region "PRODUCT TYPE"

   Private Shared _hstProductType_byProduct As New Hashtable

   ''' <summary>
   ''' Shared cache keyed by the type ID as text, filled from the PRODUCT_TYPE parameter group.
   ''' </summary>
   Public Shared Function GetProductType(lProductTypeID As Long, typConnection As IConnectionVars) As cls_Param
      Dim typParam As New cls_Param
      Try
         Dim sKey As String = ""

         sKey = CStr(lProductTypeID)
         If IsNothing(_hstProductType.Item(sKey)) = True Then
            typParam = typConnection.prmParameters.GetParamClass("PRODUCT_TYPE", lProductTypeID)
            _hstProductType.Item(sKey) = typParam
         Else
            typParam = _hstProductType.Item(sKey)
         End If
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try
      Return typParam
   End Function
   ''' <summary>
   ''' Loads the product first, then fetches the parameter for its ProductTypeID. The result is
   ''' keyed by product ID in a table separate from _hstProductType, so one type can be stored under
   ''' many product keys.
   ''' </summary>
   Public Shared Function GetProductType_FromProduct(lProductID As Long, typConnection As IConnectionVars) As cls_Param
      Dim typParam As New cls_Param
      Try
         Dim sKey As String = ""

         sKey = CStr(lProductID)
         If IsNothing(_hstProductType_byProduct.Item(sKey)) = True Then
            Dim typProduct As cls_Product = clsProduct.GetProduct(typConnection, lProductID, False, True)
            typParam = typConnection.prmParameters.GetParamClass("PRODUCT_TYPE", typProduct.ProductTypeID)
            _hstProductType_byProduct.Item(sKey) = typParam
         Else
            typParam = _hstProductType_byProduct.Item(sKey)
         End If
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try
      Return typParam
   End Function

#End Region

#Region "Dispose"
   Private disposedValue As Boolean
   Protected Overridable Sub Dispose(disposing As Boolean)
      If Not disposedValue Then
         disposedValue = True
      End If
   End Sub
   ''' <summary>
   ''' Also clears the two Shared tables, which empties the product-type caches for every instance,
   ''' not just this one.
   ''' </summary>
   Public Sub Dispose() Implements IDisposable.Dispose
      _hstClass.Clear()
      _hstProductType.Clear()
      _hstProductType_byProduct.Clear()
      _hstUOM.Clear()
      Dispose(disposing:=True)
      GC.SuppressFinalize(Me)
   End Sub
#End Region

End Class
