' Shared helpers used across the program, all taking the same connection bundle of database
' connector, central handler, multilingual processor and parameter manager, which the first two
' methods create or duplicate. The comparison methods form one recursive deep-equality check:
' EqualClassValues routes each value by its runtime type to the array, enum, sorted-list and
' generic helpers, and they call back into it for every element, adding the names of differing
' members to one caller-supplied list. The remaining methods give a day number its ordinal suffix,
' flatten tree controls breadth-first, and choose default warehouses limited by the security
' object's warehouse restriction. The warehouse defaults share a lazily created defaults object
' read under the "WMS_GEN_DEFAULTS" key. Every method catches its own exceptions, reports them
' through chlHandler.Err_Handler and returns whatever result it had built so far.
Imports Microsoft.VisualBasic.Logging
Imports CommonLibrary
Imports System.Windows.Forms
Imports CentralHandlerLibrary
Imports CentralHandlerLibrary.ApplicationObject
Imports LANTAVIA.Interfaces
Imports System.Text
Imports System.Net
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports DBStructure.clsCommonFunctions
Imports System.Reflection
Imports System.Reflection.Emit
Imports LANTAVIA.Enums
Imports LANTAVIA

Partial Public Class clsCommonFunctions

#Region "Connection Variable Functions"

    ''' <summary>
    ''' Stores the four given references unchanged in a new clsConnectionVars, with no checks, so a
    ''' Nothing argument is kept as Nothing. The bundle is returned even after an error.
    ''' </summary>
    Public Shared Function InitialiseConnectionVar(ByVal chlHandler As CentralHandlerLibrary.IHandler, ByVal dbcConnector As Interfaces.IDatabaseInterface, mlpProcessor As Multilingual.IProcessor, prmParameters As ManageParameters.IManageParameters) As Interfaces.IConnectionVars

        Dim typConnection As New clsConnectionVars

        Try


            typConnection.dbcConnector = dbcConnector
            typConnection.chlHandler = chlHandler
            typConnection.mlpProcessor = mlpProcessor
            typConnection.prmParameters = prmParameters
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typConnection
    End Function

    ''' <summary>
    ''' Builds a separate bundle for parallel work: a cloned and opened connector, a new handler
    ''' that copies the session settings of the original, the same multilingual processor, and a new
    ''' parameter manager. If anything throws, the error goes to the original handler and the
    ''' function returns Nothing, because no Return is reached.
    ''' </summary>
    Public Shared Function CloneConnection(ByVal typConnection As IConnectionVars) As IConnectionVars

        Try

            Dim typNewConnection As New clsConnectionVars(True)

            'Create a new database connection to avoid transaction overlaps
            typNewConnection.dbcConnector = typConnection.dbcConnector.Clone

            ' A failed open is only written to the Windows Application event log under source
            ' "LANTAVIA", and the unopened clone is still returned.
            If Not typNewConnection.dbcConnector.OpenConnection Then
                ' The connector is cast to DBConnector.SQLServer to read its address, port and
                ' database name for the log text. Any other connector type throws here, and the
                ' clone is then lost through the Catch.
                With DirectCast(typNewConnection.dbcConnector, DBConnector.SQLServer)
                    Dim EL As System.Diagnostics.EventLog

                    ' The event log object is created for a single write and disposed at once.
                    EL = New System.Diagnostics.EventLog("Application", ".", "LANTAVIA")
                    EL.WriteEntry("Unable to open connection to " & .IPAddress & "," & .PortNo & " " & .DatabaseName & ", from CloneConnection in " & Application.ProductName, System.Diagnostics.EventLogEntryType.[Error])
                    EL.Dispose()
                End With
            End If


            'Create a new central handler to avoid console conflicts with parallel connections
            typNewConnection.chlHandler = New Handler(Application.ProductName, False, 15000, False, "Log.dat", Application.ProductVersion)
            ' The new handler's DatabaseObject points at the cloned connector, so work done
            ' through the clone does not use the original connection.
            typNewConnection.chlHandler.DatabaseObject = typNewConnection.dbcConnector
            ' Language, application object, user, security object, server interface and message
            ' suppression are copied from the original handler, so the clone acts in the same
            ' session and under the same permissions.
            typNewConnection.chlHandler.Language = typConnection.chlHandler.Language
            typNewConnection.chlHandler.ApplicationObject = typConnection.chlHandler.ApplicationObject
            typNewConnection.chlHandler.UserID = typConnection.chlHandler.UserID
            typNewConnection.chlHandler.UserName = typConnection.chlHandler.UserName
            typNewConnection.chlHandler.SecurityObject = typConnection.chlHandler.SecurityObject
            typNewConnection.chlHandler.ServerInterface = typConnection.chlHandler.ServerInterface
            typNewConnection.chlHandler.SuppressMessages = typConnection.chlHandler.SuppressMessages
            ' The multilingual object comes from the original bundle's mlpProcessor, not from the
            ' original handler's own MultiLingualObject.
            typNewConnection.chlHandler.MultiLingualObject = typConnection.mlpProcessor
            typNewConnection.chlHandler.ServerInterface = typConnection.chlHandler.ServerInterface

            typNewConnection.mlpProcessor = typConnection.mlpProcessor

            ' The parameter manager is created new rather than copied. Its CentralHandler must be
            ' the clone's handler so that parameter work reports through the clone.
            typNewConnection.prmParameters = New ManageParameters.clsManageParameters()
            typNewConnection.prmParameters.CentralHandler = typNewConnection.chlHandler
            Return typNewConnection

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Compare Functions"

    ''' <summary>
    ''' Returns True only when both values are Nothing, or when they have the same runtime type and
    ''' no compared member differs. Checks run in order: arrays, primitives, strings, other value
    ''' types, SortedList, StringBuilder, then classes through reflection. Each differing member
    ''' adds its name to lstUnEqualFields once. Names in sIgnoreFields are skipped. If an exception
    ''' occurs after the type check, the current bOK, which may still be True, is returned.
    ''' </summary>
    Public Shared Function EqualClassValues(typConnection As Interfaces.IConnectionVars, objA As Object, objB As Object, ByRef lstUnEqualFields As List(Of String), ParamArray sIgnoreFields As String()) As Boolean


        Dim bOK As Boolean = False

        Try
            If objA Is Nothing Then
                If objB Is Nothing Then
                    bOK = True
                End If
                Return bOK
            End If

            If objB Is Nothing Then
                Return bOK
            End If

            Dim objTypeA As Type = objA.GetType
            Dim objTypeB As Type = objB.GetType

            ' The runtime types must be identical, so comparing an Integer 5 with a Long 5, or a
            ' subclass with its base class, returns False and adds no name.
            If objTypeA Is objTypeB Then
                bOK = True
            Else
                Return bOK
            End If

            ' Array elements are compared one by one in EqualArrayValues. A length mismatch
            ' returns False there without adding any name.
            If objTypeA.IsArray Then
                If Not EqualArrayValues(typConnection, objA, objB, lstUnEqualFields, sIgnoreFields) Then
                    bOK = False
                End If

                Return bOK

            End If

            ' At this level the member name is not known, so only the type is recorded. For
            ' example, Integer 3 against Integer 4 adds "Int32(name unknown)".
            If objTypeA.IsPrimitive Then
                If Not objA.Equals(objB) Then
                    EqualBuildFailMessage(typConnection, lstUnEqualFields, objTypeA.Name & "(name unknown)")
                    bOK = False
                End If
                Return bOK
            End If

            If objTypeA Is GetType(String) Then
                If Not (objA.Equals(objB)) Then
                    EqualBuildFailMessage(typConnection, lstUnEqualFields, "String (name unknown)")
                    bOK = False
                End If
                Return bOK
            End If

            ' Covers value types such as Decimal, DateTime and structures, which are compared with
            ' their own Equals. For structures without an override, that Equals compares field by
            ' field.
            If objTypeA.IsValueType Then
                If Not (objA.Equals(objB)) Then
                    EqualBuildFailMessage(typConnection, lstUnEqualFields, objTypeA.Name & "(name unknown)")
                    bOK = False
                End If
                Return bOK
            End If

            ' Only the exact SortedList type is checked here. A derived type falls through to the
            ' reflection branch below.
            If objTypeA Is GetType(System.Collections.SortedList) Then
                If Not EqualSortedListValues(typConnection, objA, objB, lstUnEqualFields, sIgnoreFields) Then
                    bOK = False
                End If
                Return bOK
            End If

            ' StringBuilder instances are equal when their current text is equal, whatever their
            ' capacity.
            If objTypeA Is GetType(StringBuilder) Then
                If objA.ToString <> objB.ToString Then
                    EqualBuildFailMessage(typConnection, lstUnEqualFields, "Stringbuilder (name unknown)")
                    bOK = False
                End If
                Return bOK
            End If

            If objTypeA.IsClass Then

                ' DeclaredOnly limits the scan to members declared on this exact type, so fields
                ' and properties inherited from base classes are never compared. Static members
                ' are included, although they hold the same value for both objects.
                Dim bfAllFlags As BindingFlags = BindingFlags.DeclaredOnly Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

                Dim PIsA() As PropertyInfo = objTypeA.GetProperties(bfAllFlags)

                Dim FIsA() As FieldInfo = objTypeA.GetFields(bfAllFlags)


                ' Fields are checked before properties, so names of differing fields come first in
                ' lstUnEqualFields.
                Dim objsA() As MemberInfo = FIsA.Cast(Of MemberInfo).Concat(PIsA).ToArray


                For Each infA As MemberInfo In objsA

                    If clsAttributeResults.IsIgnore(infA, typConnection) Then Continue For
                    ' Fields whose names end in "_BackingField" are never compared.
                    If infA.Name.EndsWith("_BackingField") Then Continue For

                    ' Because both types are identical, the member found on B's type is the same
                    ' member. The first match is the one used below.
                    Dim objInfoB() As MemberInfo = objTypeB.GetMember(infA.Name, bfAllFlags)
                    ' An ignored name matches either the exact member name or the name with "get_"
                    ' removed.
                    If sIgnoreFields IsNot Nothing Then
                        If sIgnoreFields.Contains(infA.Name) Then Continue For
                        If sIgnoreFields.Contains(infA.Name.Replace("get_", "")) Then Continue For
                    End If
                    Dim pA As PropertyInfo
                    Dim pB As PropertyInfo
                    Dim fA As FieldInfo
                    Dim fB As FieldInfo

                    Dim oA, oB As Object
                    Select Case infA.MemberType
                        Case Is = MemberTypes.NestedType
                            Continue For

                        Case Is = MemberTypes.Property
                            pA = DirectCast(infA, PropertyInfo)
                            pB = DirectCast(objInfoB(0), PropertyInfo)

                            ' Properties are read without index arguments. An indexed property
                            ' therefore throws, and the Catch ends the comparison of this whole
                            ' object.
                            oA = pA.GetValue(objA)
                            oB = pB.GetValue(objB)

                            ' Enum members are compared by value. The enum helper adds no name, so
                            ' only the property name is recorded.
                            If pA.PropertyType.IsEnum Then
                                If Not EqualEnumValues(typConnection, oA, oB, lstUnEqualFields, sIgnoreFields) Then
                                    EqualBuildFailMessage(typConnection, lstUnEqualFields, pB.Name)
                                    bOK = False
                                End If
                                Continue For

                            End If

                            ' Generic-typed members, such as List(Of T), go through a count check
                            ' and then an element-by-element comparison in EqualGenericValues.
                            If pA.PropertyType.IsGenericType Then
                                If Not EqualGenericValues(typConnection, oA, oB, lstUnEqualFields, sIgnoreFields) Then
                                    EqualBuildFailMessage(typConnection, lstUnEqualFields, pB.Name)
                                    bOK = False
                                End If
                                Continue For
                            End If

                            ' A differing array member records the names found inside the elements
                            ' and then the property name itself.
                            If pA.PropertyType.IsArray Then
                                If Not EqualArrayValues(typConnection, oA, oB, lstUnEqualFields, sIgnoreFields) Then
                                    EqualBuildFailMessage(typConnection, lstUnEqualFields, pB.Name)
                                    bOK = False
                                End If
                                Continue For
                            End If


                        ' Fields take the same enum, generic and array paths as properties, and
                        ' additionally recurse into any class-typed field.
                        Case Is = MemberTypes.Field
                            fA = DirectCast(infA, FieldInfo)
                            fB = DirectCast(objInfoB(0), FieldInfo)


                            oA = fA.GetValue(objA)
                            oB = fB.GetValue(objB)

                            If fA.FieldType.IsEnum() Then
                                If Not EqualEnumValues(typConnection, oA, oB, lstUnEqualFields, sIgnoreFields) Then
                                    EqualBuildFailMessage(typConnection, lstUnEqualFields, fB.Name)
                                    bOK = False
                                End If
                                Continue For

                            End If


                            If fA.FieldType.IsGenericType Then
                                If Not EqualGenericValues(typConnection, oA, oB, lstUnEqualFields, sIgnoreFields) Then
                                    EqualBuildFailMessage(typConnection, lstUnEqualFields, fB.Name)
                                    bOK = False
                                End If
                                Continue For
                            End If

                            If fA.FieldType.IsArray Then
                                If Not EqualArrayValues(typConnection, oA, oB, lstUnEqualFields, sIgnoreFields) Then
                                    EqualBuildFailMessage(typConnection, lstUnEqualFields, fB.Name)
                                    bOK = False
                                End If
                                Continue For
                            End If

                            ' This includes String fields, so a field sName holding "a" against
                            ' "b" records both "String (name unknown)" from the inner call and
                            ' "sName".
                            If fA.FieldType.IsClass Then
                                DebugWriteline("Could be a Class: " & infA.Name)
                                If Not EqualClassValues(typConnection, oA, oB, lstUnEqualFields, sIgnoreFields) Then
                                    EqualBuildFailMessage(typConnection, lstUnEqualFields, fB.Name)
                                    bOK = False
                                End If
                                Continue For
                            End If

                        Case Else
                            Continue For
                    End Select


                    ' Reached by properties not already handled and by plain value-type fields. If
                    ' exactly one side is Nothing, the member differs. If both are Nothing, it
                    ' counts as equal.
                    If oA Is Nothing Or oB Is Nothing Then
                        If Not (oA Is Nothing And oB Is Nothing) Then
                            EqualBuildFailMessage(typConnection, lstUnEqualFields, infA.Name)
                            bOK = False
                        End If
                        Continue For

                    End If

                    If pA IsNot Nothing AndAlso pA.PropertyType.IsGenericType Then
                        If Not EqualGenericValues(typConnection, oA, oB, lstUnEqualFields, sIgnoreFields) Then
                            EqualBuildFailMessage(typConnection, lstUnEqualFields, pB.Name)
                            bOK = False
                        End If
                        Continue For
                    End If

                    If pA IsNot Nothing AndAlso pA.PropertyType.IsArray Then
                        If Not EqualArrayValues(typConnection, oA, oB, lstUnEqualFields, sIgnoreFields) Then
                            EqualBuildFailMessage(typConnection, lstUnEqualFields, pB.Name)
                            bOK = False
                        End If
                        Continue For
                    End If

                    ' Class-typed properties recurse, except String and Hashtable, which fall
                    ' through to their own Equals below.
                    If pA IsNot Nothing AndAlso pA.PropertyType.IsClass AndAlso pA.PropertyType IsNot GetType(String) AndAlso pA.PropertyType IsNot GetType(Hashtable) Then
                        If Not EqualClassValues(typConnection, oA, oB, lstUnEqualFields, sIgnoreFields) Then
                            EqualBuildFailMessage(typConnection, lstUnEqualFields, pB.Name)
                            bOK = False
                        End If
                        Continue For
                    End If

                    ' The recorded name comes from the field or property that was just read,
                    ' depending on the member's kind.
                    If Not oA.Equals(oB) Then

                        Dim sName As String
                        If infA.MemberType = MemberTypes.Field Then
                            sName = fA.Name
                        Else
                            sName = pA.Name
                        End If

                        EqualBuildFailMessage(typConnection, lstUnEqualFields, sName)
                        bOK = False
                    End If

                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK

    End Function


    ''' <summary>
    ''' Records a differing member's name. A Nothing list means the caller only wants the Boolean
    ''' result, and duplicates are dropped so each name appears once, in order of its first failure.
    ''' </summary>
    Private Shared Sub EqualBuildFailMessage(ByVal typConnection As Interfaces.IConnectionVars, ByVal lstUnEqualFields As List(Of String), ByVal sName As String)
        Try
            If lstUnEqualFields Is Nothing Then Exit Sub
            If lstUnEqualFields.Contains(sName) Then Exit Sub
            lstUnEqualFields.Add(sName)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Applies the same Nothing and exact-type checks as EqualClassValues, then requires equal
    ''' lengths and compares elements by index through EqualClassValues. The loop does not stop at
    ''' the first mismatch, so every differing element adds its names. Example: {1,2,3} against
    ''' {1,5,3} fails at index 1, records "Int32(name unknown)" and returns False. Two empty arrays
    ''' of the same type return True.
    ''' </summary>
    Public Shared Function EqualArrayValues(typConnection As Interfaces.IConnectionVars, ByRef objA As Object, ByRef objB As Object, ByRef glsUnEqualFields As List(Of String), sIgnoreFields As String()) As Boolean

        Dim bOK As Boolean = False

        Try
            If objA Is Nothing Then
                If objB Is Nothing Then
                    bOK = True
                End If
                Return bOK
            End If

            If objB Is Nothing Then
                Return bOK
            End If

            Dim objTypeA As Type = objA.GetType
            Dim objTypeB As Type = objB.GetType

            If objTypeA Is objTypeB Then
                bOK = True
            Else
                Return bOK
            End If

            Dim aA As Array = DirectCast(objA, Array)
            Dim aB As Array = DirectCast(objB, Array)

            If aA.Length <> aB.Length Then
                bOK = False
                Return bOK
            End If

            For lLoop As Long = 0 To CLng(aA.Length) - 1
                If Not EqualClassValues(typConnection, aA(lLoop), aB(lLoop), glsUnEqualFields, sIgnoreFields) Then bOK = False
            Next




        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK

    End Function
    ''' <summary>
    ''' After the Nothing and exact-type checks, enum values are compared with Equals. A non-enum
    ''' value of the same type is left True. No name is recorded here, because the caller adds the
    ''' member name.
    ''' </summary>
    Public Shared Function EqualEnumValues(typConnection As Interfaces.IConnectionVars, ByRef objA As Object, ByRef objB As Object, ByRef glsUnEqualFields As List(Of String), sIgnoreFields As String()) As Boolean

        Dim bOK As Boolean = False

        Try
            If objA Is Nothing Then
                If objB Is Nothing Then
                    bOK = True
                End If
                Return bOK
            End If
            If objB Is Nothing Then
                Return bOK
            End If

            Dim objTypeA As Type = objA.GetType
            Dim objTypeB As Type = objB.GetType

            If objTypeA Is objTypeB Then
                bOK = True
            Else
                Return bOK
            End If


            If objTypeA.IsEnum Then
                bOK = objA.Equals(objB)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' The casts happen before the Nothing checks. Casting Nothing gives Nothing, but an object
    ''' that is not a SortedList throws, and the method then returns False through the Catch.
    ''' </summary>
    Public Shared Function EqualSortedListValues(typConnection As Interfaces.IConnectionVars, ByRef objA As Object, ByRef objB As Object, ByRef glsUnEqualFields As List(Of String), ParamArray asIgnoreFields As String()) As Boolean


        Dim bEqual As Boolean = False
        Try


            Dim slFieldsA As SortedList = DirectCast(objA, SortedList)
            Dim slFieldsB As SortedList = DirectCast(objB, SortedList)


            If objA Is Nothing Then
                If objB Is Nothing Then
                    bEqual = True
                End If
                Return bEqual
            End If

            If objB Is Nothing Then
                Return bEqual
            End If

            Dim objTypeA As Type = objA.GetType
            Dim objTypeB As Type = objB.GetType

            If objTypeA Is objTypeB Then
                bEqual = True
            Else
                Return bEqual
            End If


            ' Lists with different counts differ without recording a name.
            If slFieldsA.Count <> slFieldsB.Count Then
                bEqual = False
                Return bEqual
            End If

            ' Only values are compared, position by position, and keys are never compared. Because
            ' a SortedList keeps entries ordered by key, index 0 holds each list's smallest key.
            For lLoop As Long = 0 To slFieldsA.Count - 1

                If Not EqualClassValues(typConnection, slFieldsA.GetByIndex(lLoop), slFieldsB.GetByIndex(lLoop), glsUnEqualFields, asIgnoreFields) Then
                    bEqual = False

                End If
            Next


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bEqual

    End Function

    ''' <summary>
    ''' Value types without a Count property, such as KeyValuePair, are compared with Equals.
    ''' Collections must first have equal Count values and are then walked in parallel, with each
    ''' pair of elements passed to EqualClassValues. Dictionary entries therefore arrive as
    ''' KeyValuePair structures and are compared on both key and value.
    ''' </summary>
    Public Shared Function EqualGenericValues(typConnection As Interfaces.IConnectionVars, ByRef objA As Object, ByRef objB As Object, ByRef glsUnEqualFields As List(Of String), sIgnoreFields As String()) As Boolean


        Dim bEqual As Boolean = False
        Try


            If objA Is Nothing Then
                If objB Is Nothing Then
                    bEqual = True
                End If
                Return bEqual
            End If

            If objB Is Nothing Then
                Return bEqual
            End If

            Dim objTypeA As Type = objA.GetType
            Dim objTypeB As Type = objB.GetType

            If objTypeA Is objTypeB Then
                bEqual = True
            Else
                Return bEqual
            End If

            ' Only a public instance property named Count is found here.
            Dim piCount As PropertyInfo = objTypeA.GetProperty("Count")

            If piCount Is Nothing AndAlso objTypeA.IsValueType Then
                bEqual = objA.Equals(objB)
                Return bEqual
            End If


            Dim lCountA As Integer = CInt(piCount.GetValue(objA, Nothing))
            Dim lCountB As Integer = CInt(piCount.GetValue(objB, Nothing))

            If lCountA <> lCountB Then
                bEqual = False
                Return bEqual
            End If


            Dim oEnumA As IEnumerator = DirectCast(objA, IEnumerable).GetEnumerator
            Dim oEnumB As IEnumerator = DirectCast(objB, IEnumerable).GetEnumerator

            ' Elements are paired by enumeration order, so two collections holding the same items
            ' in a different order compare as unequal. The equal counts checked above guarantee
            ' that B always has a matching element to move to.
            While oEnumA.MoveNext
                oEnumB.MoveNext()

                Dim oValA As Object = oEnumA.Current
                Dim oValB As Object = oEnumB.Current

                If Not EqualClassValues(typConnection, oValA, oValB, glsUnEqualFields, sIgnoreFields) Then
                    bEqual = False

                End If
            End While


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bEqual

    End Function

#End Region


    ''' <summary>
    ''' Chooses the suffix from the last digit, then forces "th" for exactly 11, 12 and 13. For
    ''' example, 22 gives "22nd", while 12 first gives "12nd" and then "12th". A negative number has
    ''' a negative remainder, matches no case and returns "".
    ''' </summary>
    Public Shared Function DayWithSuffix(ByVal iDayNumber As Integer, ByVal typConnection As IConnectionVars) As String

        Dim sSuffix As String = ""

        Try
            Select Case iDayNumber Mod 10
                Case 1
                    sSuffix = iDayNumber.ToString & "st"

                Case 2
                    sSuffix = iDayNumber.ToString & "nd"

                Case 3
                    sSuffix = iDayNumber.ToString & "rd"

                Case 0, 4 To 9
                    sSuffix = iDayNumber.ToString & "th"


            End Select
            ' This override applies only to these exact values, so it must run after the
            ' last-digit choice.
            Select Case iDayNumber
                Case 11, 12, 13
                    sSuffix = iDayNumber.ToString & "th"
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSuffix

    End Function

    ''' <summary>
    ''' Flattens the tree breadth-first: all root nodes in order, then their children level by
    ''' level. Example: roots A (children A1, A2) and B (child B1) give A, B, A1, A2, B1. An
    ''' exception returns the nodes gathered so far.
    ''' </summary>
    Public Shared Function TreeListNodesToList(typConnection As Interfaces.IConnectionVars, TV As TreeView) As List(Of TreeNode)

        Dim lstNodes As New List(Of TreeNode)

        Try
            Dim qType As Queue(Of TreeNode) = New Queue(Of TreeNode)()

            For Each trnNode As TreeNode In TV.Nodes
                qType.Enqueue(trnNode)
            Next

            Dim currentNode As TreeNode
            While qType.Count > 0
                currentNode = qType.Dequeue()

                lstNodes.Add(currentNode)

                For Each trnChildNode As TreeNode In currentNode.Nodes
                    qType.Enqueue(trnChildNode)
                Next
            End While

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstNodes

    End Function

    ''' <summary>
    ''' Walks the tree list control with the same breadth-first queue as the TreeView overload,
    ''' producing the same level-by-level order.
    ''' </summary>
    Public Shared Function TreeListNodesToList(typConnection As Interfaces.IConnectionVars, TV As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeList) As List(Of LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode)

        Dim lstNodes As New List(Of LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode)

        Try
            Dim qType As Queue(Of LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode) = New Queue(Of LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode)()

            For Each trnNode As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode In TV.Nodes
                qType.Enqueue(trnNode)
            Next

            Dim currentNode As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode
            While qType.Count > 0
                currentNode = qType.Dequeue()

                lstNodes.Add(currentNode)

                For Each trnChildNode As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode In currentNode.Nodes
                    qType.Enqueue(trnChildNode)
                Next
            End While

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstNodes

    End Function

#Region "Default Values"

    ''' <summary>
    ''' Acts only when the text box has no warehouse (ID 0). It first applies the general "WH_DEF"
    ''' default if the warehouse restriction allows it. It then calls SetWarehouseDefaultByUser, so
    ''' a user default above zero replaces the general one.
    ''' </summary>
    Public Shared Sub SetDefaultWarehouse(ByRef txtWarehouse As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced, typUser As LANTAVIA.Entities.cls_User, typConnection As Interfaces.IConnectionVars)
        Try
            ' The defaults object is created on first use and kept in a shared field, so later
            ' calls from any caller reuse it.
            If _typWMSGenDefaults Is Nothing Then _typWMSGenDefaults = New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            Dim lWarehouseID As Long = _typWMSGenDefaults.GetValue_DefaultValue("WH_DEF")
            ' When warehouses are restricted, a default outside the allowed list becomes 0, which
            ' the check below treats as no default.
            If typConnection.chlHandler.SecurityObject.RestrictToWarehouses Then
                If Not typConnection.chlHandler.SecurityObject.RestrictedWarehousesList.Contains(lWarehouseID) Then
                    lWarehouseID = 0
                End If
            End If
            If txtWarehouse.ID = 0 Then
                If lWarehouseID > 0 Then
                    txtWarehouse.ID = lWarehouseID
                    txtWarehouse.PopulateDetails(0)
                End If
                SetWarehouseDefaultByUser(txtWarehouse, typUser, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the user's default warehouse only when it is above zero. Otherwise the text box is
    ''' left as it is.
    ''' </summary>
    Public Shared Sub SetWarehouseDefaultByUser(ByRef txtWarehouse As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced, typUser As LANTAVIA.Entities.cls_User, typConnection As Interfaces.IConnectionVars)
        Try
            Dim lWarehouseID As Integer = typUser.DefaultWarehouseID
            If lWarehouseID > 0 Then
                txtWarehouse.ID = lWarehouseID
                txtWarehouse.PopulateDetails(0)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prefers the user's default warehouse and otherwise uses the general "WH_DEF" default, then
    ''' applies the warehouse restriction. A result of 0 means no usable default. Example: user
    ''' default 0, general default 7 and an allowed list of {3,5} return 0. On error, the value
    ''' reached so far is returned.
    ''' </summary>
    Public Shared Function GetDefaultWarehouseID(typConnection As Interfaces.IConnectionVars, typUser As LANTAVIA.Entities.cls_User) As Long
        Dim lWarehouseID As Long
        Try
            If typUser.DefaultWarehouseID > 0 Then
                lWarehouseID = typUser.DefaultWarehouseID
            Else
                If _typWMSGenDefaults Is Nothing Then _typWMSGenDefaults = New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
                lWarehouseID = _typWMSGenDefaults.GetValue_DefaultValue("WH_DEF")
            End If
            If lWarehouseID > 0 AndAlso typConnection.chlHandler.SecurityObject.RestrictToWarehouses Then
                If Not typConnection.chlHandler.SecurityObject.RestrictedWarehousesList.Contains(lWarehouseID) Then
                    lWarehouseID = 0
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lWarehouseID
    End Function

    ''' <summary>
    ''' Returns an SQL condition limiting rows to the allowed warehouses, or "" when there is no
    ''' restriction. sWhere only decides whether to add a leading " AND ". Its text is not part of
    ''' the result, and sTablePrefix must include its own separator. Example: sWhere "Active = 1",
    ''' prefix "w." and allowed {3,5} give " AND w.WarehouseID IN (3,5)".
    ''' </summary>
    Public Shared Function GetRestrictedWarehouseWhere(sWhere As String, typConnection As Interfaces.IConnectionVars, Optional sTablePrefix As String = "") As String
        Dim sSql As String = ""
        Try
            If typConnection.chlHandler.SecurityObject.RestrictToWarehouses Then
                If sWhere <> "" Then sSql = " AND "
                sSql = sSql & sTablePrefix & "WarehouseID IN (" & String.Join(",", typConnection.chlHandler.SecurityObject.RestrictedWarehousesList) & ")"
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

#End Region

End Class
