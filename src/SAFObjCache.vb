' Keeps an in-memory copy of another ISAFObject's rows so they can be browsed, filtered, sorted,
' searched and edited without moving the source, and writes edits back on request. Assigning
' Parent loads one CacheRec per source row, holding only that row's ID or bookmark. Column values
' are fetched lazily by the default ReadField property, which repositions the parent and stores
' each value in a per-row slot; FieldIndex numbers the slots from the shared mFieldMap. Navigation
' moves mIndex together with the mIsBOF and mIsEOF flags, and both Filter and Find run a
' CacheEvaluator against this object row by row. Order reads sort keys into each row and QSort
' reorders mRec through KeyComp, while edits stay in the cache, flagged per row and slot, until
' Execute("UpdateBatch") runs the private Update on each row to delete, insert or overwrite parent
' rows. Option Compare Text makes string operators, StrComp and InStr in this file ignore case.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' With no class interface and ISAFObject as the default interface, COM clients reach this object
''' only through ISAFObject members; the public ReadField and DBType are not part of that interface,
''' so only .NET callers see them.
''' </summary>
<ComVisible(True)>
<ProgId("SAFObjCache_NET.SAFObjCache")>
<ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))>
<ClassInterface(ClassInterfaceType.None)>
Public Class SAFObjCache
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' One entry per cached row. Slot 0 always exists, even with no rows, so mRec(0) and its arrays
    ''' can always be addressed; mIsEmpty tells a real row from that placeholder. Order reorders the
    ''' entries in place, so a row's array position is not its identity; CacheRec.Index is.
    ''' </summary>
    Private mRec() As CacheRec
    ''' <summary>
    ''' Column names seen so far, upper-cased and trimmed; a name's position i is the slot number
    ''' used in every row's Fields and Updated arrays. Element 0 never gets a name, so slot numbers
    ''' start at 1. FieldIndex appends unknown names, so the map only grows until Init or the next
    ''' load resets it.
    ''' </summary>
    Private mFieldMap() As String

    Private mSAFType As String = ""
    Private mTableName As String = ""
    Private mFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields
    ''' <summary>
    ''' Position of the current row in mRec, starting at -1 until a load or AddNew produces a row.
    ''' Order, Filter and UpdateBatch use mIndex itself as their loop counter so that the default
    ''' property and the private Update work on the row under test.
    ''' </summary>
    Private mIndex As Integer
    ''' <summary>
    ''' When True, navigation, Count and the position attributes skip rows whose IsFilteredOut flag
    ''' is set.
    ''' </summary>
    Private mIsFiltered As Boolean
    Private mIsEmpty As Boolean
    ''' <summary>
    ''' mIsBOF and mIsEOF both True is the empty state: FirstRec, LastRec, Move and Count all treat
    ''' it as no rows, and Filter produces it when every row is filtered out. Exactly one of them
    ''' True means the position is before the first or after the last visible row.
    ''' </summary>
    Private mIsBOF As Boolean
    Private mIsEOF As Boolean
    ''' <summary>
    ''' Set through Attributes before Parent. The load then reads every non-chapter column into the
    ''' cache and drops the parent; afterwards ReadField answers only from the cache and the private
    ''' Update writes nothing back.
    ''' </summary>
    Private mReadOnly As Boolean
    ''' <summary>
    ''' True only while the Parent setter loads rows and reapplies filter and order, so ReadField
    ''' still fetches from the parent during a read-only load.
    ''' </summary>
    Private mForceRead As Boolean
    ''' <summary>
    ''' -1 loads every parent row from the first; any other value caps the load at that many rows,
    ''' starting at the parent's current row.
    ''' </summary>
    Private mRowCount As Integer
    Private mOrder As String = ""
    ''' <summary>
    ''' One entry per Order term: whether it sorts descending, and the data type KeyComp compares it
    ''' as.
    ''' </summary>
    Private mOrderDesc() As Boolean
    Private mOrderTypes() As Mellaria.SAF.SAFTypeLibNET.SAFDataType
    Private mFilter As String = ""
    ''' <summary>
    ''' When True, each row is tied to its parent row by the parent's ID column and found again with
    ''' Find("ID=..."); otherwise it is tied by the parent's bookmark.
    ''' </summary>
    Private mUseID As Boolean
    Private mLinksWithFind As Boolean
    ''' <summary>
    ''' Link objects shared through the connection's CachedLinks attribute, keyed by LinkObject
    ''' name. They are taken only when LinksWithFind was set before Parent, and the Field getter
    ''' then uses them instead of building a link object per read.
    ''' </summary>
    Private mCachedLinks As Dictionary(Of String, Object)
    ''' <summary>
    ''' Makes Requery give every attached link object a local requery even when its link value is
    ''' unchanged.
    ''' </summary>
    Private mForceLinkRequery As Boolean
    ''' <summary>
    ''' True from AddNew until Update or CancelUpdate. While it is set, write-once fields may be
    ''' written again, and CancelUpdate marks the new row deleted.
    ''' </summary>
    Private mIsAdding As Boolean
    Private mValid As Boolean
    ''' <summary>
    ''' Lets the Field setter write fields marked read-only or write-once.
    ''' </summary>
    Private mAllowAllWrites As Boolean
    ''' <summary>
    ''' Copied from the parent when a row fails to write back in the private Update; returned by
    ''' Attributes(ErrorDescription).
    ''' </summary>
    Private mErrorDescription As String = ""
    Private mTag As Object
    Private mCanMoveRows As Boolean

    Private mReferencingField As String = ""
    ''' <summary>
    ''' When True, the private Update leaves the parent rows of deleted rows in place and reports
    ''' them as written.
    ''' </summary>
    Private mSoftWrite As Boolean

    ''' <summary>
    ''' Source of rows and field definitions. It is cleared after a read-only load, so several
    ''' members check it for Nothing and fall back to the cache or to this object's own fields.
    ''' </summary>
    Private mParent As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect

    ''' <summary>
    ''' Starts empty and valid; nothing is loaded until Parent is assigned.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ISAFObject_Init()
        mValid = True
    End Sub

    ''' <summary>
    ''' Resets the cache to the empty placeholder state, clears the order and filter text, and
    ''' resets the RowCount and ReadOnly settings. UseIDSort, LinksWithFind, SoftWrite and the
    ''' parent reference are kept.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init

        ' Errors go to ErrHandler, which re-raises them with this routine's name prefixed; most
        ' routines here follow the same pattern.
        On Error GoTo LErrHandler

        ' Slot 0 gets one-element Fields and Updated arrays so the placeholder row can be indexed;
        ' element 0 of them is never a real column, because FieldIndex numbers from 1.
        ReDim mRec(0)
        ReDim mRec(0).Fields(0)
        ReDim mRec(0).Updated(0)
        ReDim mFieldMap(0)

        ' Both flags True with mIndex -1 is the no-rows state; mRowCount -1 means the next load
        ' takes every parent row.
        mIndex = -1
        mIsBOF = True
        mIsEOF = True
        mRowCount = -1
        mReadOnly = False
        mIsFiltered = False
        mIsEmpty = True
        mOrder = ""
        mFilter = ""

        Return True

LErrHandler:
        Select Case ErrHandler(mSAFType & "(Cached)  -> Init")
            Case ErrorResumeEnum.sResume
                Resume
            Case ErrorResumeEnum.sResumeNext
                Resume Next
        End Select
        Return False

    End Function

    'SECTION :  Structures, Enums
    '================================================================================

    Private Structure CacheRec
        ''' <summary>
        ''' Set by AddNew. The private Update inserts such a row into the parent, and a row that is
        ''' both added and deleted is never sent to it.
        ''' </summary>
        Public IsAdded As Boolean
        ''' <summary>
        ''' Set by Delete, and by CancelUpdate during an add. The row stays in mRec and navigation
        ''' still visits it; ActualRowCount leaves it out, and the private Update removes its parent
        ''' row.
        ''' </summary>
        Public IsDeleted As Boolean
        ''' <summary>
        ''' Set by any write through the private Field setter to a name not starting with '@', and
        ''' by the interface Update. It tells the private Update to copy the row's cached values to
        ''' the parent.
        ''' </summary>
        Public IsUpdated As Boolean
        ''' <summary>
        ''' Result of the row's last write-back; also set True when the row is loaded or added.
        ''' </summary>
        Public IsValid As Boolean
        ''' <summary>
        ''' Set by Filter. Navigation, Count, ActualRowCount, CurrentIndex and PercentDone skip rows
        ''' with this flag.
        ''' </summary>
        Public IsFilteredOut As Boolean
        ''' <summary>
        ''' Parent bookmark of the row when UseIDSort is off; for an added row it is set once the
        ''' private Update has inserted the row.
        ''' </summary>
        Public Bookmark As Object
        Public ID As Integer
        ''' <summary>
        ''' Load or add position of the row. It moves with the row when Order sorts mRec, and the
        ''' Bookmark property hands it out and looks it up again.
        ''' </summary>
        Public Index As Integer
        ''' <summary>
        ''' Sort keys read by Order, one per term. With no order there is a single key holding
        ''' Index, which restores load order.
        ''' </summary>
        Public OrderMap() As Object

        ''' <summary>
        ''' Column values by FieldIndex slot; Nothing means not read yet. The array is grown on
        ''' demand, so it can be shorter than mFieldMap.
        ''' </summary>
        Public Fields() As Object
        ''' <summary>
        ''' Per slot, True once a value was written through the private Field setter; the private
        ''' Update uses it to pick which dotted link values to send with WriteField.
        ''' </summary>
        Public Updated() As Boolean
    End Structure

    ''' <summary>
    ''' Values a routine's error handler switches on after calling ErrHandler.
    ''' </summary>
    Public Enum ErrorResumeEnum
        sResume = 0
        sResumeNext = 1
        sMoveFirst = 2
    End Enum

    'SECTION :  Properties
    '================================================================================

    Private Property Parent As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(pValue As Mellaria.SAF.SAFTypeLibNET.ISAFObject)

            On Error GoTo LErrHandler

            ' Assigning Nothing is ignored; the old parent and the cached rows stay.
            If pValue Is Nothing Then Exit Property

            mParent = pValue
            ' The connection comes from the parent, so later params, link objects and SQL use the
            ' same connection.
            mSAFConnect = mParent.SAFConnect

            ' If the parent is itself a link child whose link value (other than "0") no longer
            ' matches the value its own parent gives for ParentName, the parent is updated and
            ' requeried before its rows are copied, so the cache follows the outer object's
            ' current row.
            If Not mParent.LinkProperty Is Nothing Then
                If Len(mParent.LinkProperty.Name) > 0 AndAlso Len(mParent.LinkProperty.ParentName) > 0 Then
                    If CStr(mParent.Parent(mParent.LinkProperty.ParentName)) <> mParent.LinkProperty.Value AndAlso
                    mParent.LinkProperty.Value <> "0" Then
                        If Not IsNothing(mParent.Parent(mParent.LinkProperty.ParentName)) Then
                            mParent.LinkProperty.Value = mParent.Parent(mParent.LinkProperty.ParentName)
                            mParent.Requery(True, False, True)
                        End If
                    End If
                End If
            End If

            ' Type, field list and the CanMoveRows setting are taken from the parent at every
            ' load.
            mSAFType = mParent.SAFType
            ' TypeName gives the parent's class name; the Field getter builds local query names
            ' for link objects from it.
            mTableName = TypeName(mParent)
            mCanMoveRows = mParent.Attributes(ISAFObjectAttributeEnum.CanMoveRows)
            mFields = mParent.Fields

            ' Only a LinksWithFind setting made before Parent is assigned picks up the shared link
            ' cache.
            If mLinksWithFind Then mCachedLinks = mSAFConnect.Attributes(ISAFConnectAttributeEnum.sSAFConnect_CachedLinks)

            ' Every load starts from the empty state and a fresh field map, so all values cached
            ' from an earlier parent or load are discarded.
            mIsFiltered = False
            mIsEmpty = True
            mIsBOF = True
            mIsEOF = True
            mIndex = -1

            ReDim mFieldMap(0)

            Dim i As Integer
            Dim lBookmark As Object
            Dim lField As ISAFField
            Dim lCount As Integer
            Dim lValue As Object

            ' Slots are reserved for the expected rows: all of the parent's rows, or mRowCount.
            ' Example: mRowCount 20 on a parent with 5 rows left reserves 20 slots, and the trim
            ' after the loop cuts them to 5.
            If mRowCount = -1 Then lCount = mParent.Count Else lCount = mRowCount
            ' With no rows the cache stays in the placeholder state and the load ends here,
            ' without filter, order or FirstRec.
            If lCount = 0 Then
                ReDim mRec(0)
                ReDim mRec(0).Fields(0)
                ReDim mRec(0).Updated(0)
                Exit Property
            Else
                ' Only slot 0 gets its arrays here; each loaded row sizes its own below.
                ReDim mRec(lCount - 1)
                ReDim mRec(0).Fields(0)
                ReDim mRec(0).Updated(0)
            End If

            ' Lets ReadField reach the parent during a read-only load.
            mForceRead = True

            If mRowCount = -1 Then

                ' A full load walks the parent from its first row and puts the parent back on its
                ' first row afterwards.
                mParent.FirstRec()
                Do While mParent.EOF = False
                    mIndex = mIndex + 1
                    ReDim mRec(mIndex).Fields(0)
                    ReDim mRec(mIndex).Updated(0)
                    ' Each row starts valid and unchanged, with Index equal to its slot.
                    mRec(mIndex).IsValid = True
                    mRec(mIndex).Index = mIndex
                    mIsEmpty = False
RetryBKM1:
                    ' An ID read that fails with this error number skips that parent row: the
                    ' parent moves on and the same slot is retried, so skipped rows take no slot.
                    If mUseID Then
                        On Error Resume Next
                        mRec(mIndex).ID = mParent.Field("ID")
                        If Err.Number = -2147220788 Then
                            On Error GoTo LErrHandler
                            mParent.NextRec()
                            ' Skipping a failing row at the end of the parent ends the load and
                            ' gives its slot back.
                            If mParent.EOF Then
                                mIndex = mIndex - 1
                                mIsEmpty = mIndex < 0
                                GoTo L1
                            End If
                            GoTo RetryBKM1
                        End If
                        On Error GoTo LErrHandler
                    Else
                        mRec(mIndex).Bookmark = mParent.Bookmark
                    End If
                    ' A read-only load reads every non-chapter column now through the default
                    ' property, which caches the value because mForceRead is set; the parent is
                    ' dropped at the end, so nothing can be fetched later.
                    If mReadOnly Then
                        For Each lField In mFields
                            If lField.FType <> SAFDataType.sADODB_Chapter Then lValue = Me(lField.Name)
                        Next
                    End If

                    mParent.NextRec()
                Loop
L1:

                mParent.FirstRec()

            Else

                ' A capped load starts at the parent's current row. It saves that position, or
                ' DBNull when the parent is off its rows, so the position can be restored.
                If mParent.BOF = False AndAlso mParent.EOF = False Then lBookmark = mParent.Bookmark Else lBookmark = DBNull.Value

                ' Reads at most mRowCount rows and stops early at the parent's EOF; skipped rows
                ' do not count towards the cap.
                For i = 1 To mRowCount
                    If mParent.EOF Then Exit For
                    mIndex = mIndex + 1
                    ReDim mRec(mIndex).Fields(0)
                    ReDim mRec(mIndex).Updated(0)
                    mRec(mIndex).Index = mIndex
                    mRec(mIndex).IsValid = True
                    mIsEmpty = False
RetryBKM2:
                    If mUseID Then
                        On Error Resume Next
                        mRec(mIndex).ID = mParent.Field("ID")
                        If Err.Number = -2147220788 Then
                            On Error GoTo LErrHandler
                            mParent.NextRec()
                            ' Same rule as the full load: a failing row at the end ends the load
                            ' and frees its slot.
                            If mParent.EOF Then
                                mIndex = mIndex - 1
                                mIsEmpty = mIndex < 0
                                GoTo L2
                            End If
                            GoTo RetryBKM2
                        End If
                        On Error GoTo LErrHandler
                    Else
                        mRec(mIndex).Bookmark = mParent.Bookmark
                    End If
                    If mReadOnly Then
                        For Each lField In mFields
                            If lField.FType <> SAFDataType.sADODB_Chapter Then lValue = Me(lField.Name)
                        Next
                    End If
                    mParent.NextRec()

                Next

L2:

                ' The parent is put back where the capped load found it; if the load left it at
                ' EOF, it is first moved to its first row.
                If IsDBNull(lBookmark) = False Then

                    If mParent.EOF AndAlso mParent.BOF = False Then mParent.FirstRec()
                    mParent.Bookmark = lBookmark

                End If

            End If

            ' A cap above the rows left in the parent, or skipped rows, leave unused slots at the end;
            ' a load of no row keeps only the placeholder slot 0.
            ReDim Preserve mRec(Math.Max(mIndex, 0))

            ' Filter and order are reapplied to the freshly loaded rows while mForceRead is still
            ' set, so their reads go to the parent.
            If mIsEmpty = False Then

                mIsBOF = False
                mIsEOF = False
                If mFilter <> "" Then Filter = mFilter
                If mOrder <> "" Then Order = mOrder

            End If

            mForceRead = False

            ' The load ends on the first visible row.
            ISAFObject_FirstRec()

            ' A read-only cache keeps no parent once loaded. Attribute reads that fall through to
            ' the parent, and forwarded Execute requests other than LinkedFieldType, then answer
            ' Nothing.
            If mReadOnly Then mParent = Nothing

            Exit Property
LErrHandler:
            Select Case ErrHandler(mSAFType & "(Cached)  -> Set Parent")
                Case ErrorResumeEnum.sResume
                    Resume
                Case ErrorResumeEnum.sResumeNext
                    Resume Next
                    Exit Property
            End Select
        End Set

    End Property

    ''' <summary>
    ''' Interface read of a column. Plain columns come from the default property; dotted names
    ''' ("Link.Column") and chapter columns, which yield link objects, are resolved here.
    ''' </summary>
    Private Property ISAFObject_Field(pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
        Get

            'perform the get_Field
            Dim lVal As Object = Nothing
            Dim lParam As Mellaria.SAF.SAFParamsTypeLib.ISAFParams

            Dim lIndex As Integer
            Dim lLinkIndex As Integer
            Dim lValue As Object
            Dim lLinkOb As Mellaria.SAF.SAFTypeLibNET.ISAFObject
            Dim lLinkProp As ISAFProperty
            Dim lRefField As ISAFField
            Dim lStr As String = ""

            Static sIndexProcessing As String = ""
            Static inProcField As Boolean

            On Error GoTo LErrHandler

            ' Static locals keep per-instance state across calls; a nested read of the same name
            ' while this one runs returns Nothing instead of recursing.
            If inProcField AndAlso StrComp(sIndexProcessing, pIndex) = 0 Then Return Nothing

            'set inProcField and the currently processed index
            inProcField = True
            sIndexProcessing = pIndex

            ' Off a row, '@' names, dotted names and plain non-chapter columns give Nothing. A
            ' chapter column gives either the shared link object with no current row, or the
            ' parent's own link object.
            If mIsBOF OrElse mIsEOF Then
                If AscW(pIndex) = 64 Then
                ElseIf InStr(1, pIndex, ".") > 0 Then
                Else
                    If mFields(pIndex).FType = SAFDataType.sADODB_Chapter Then
                        lRefField = mFields(pIndex)

                        ' The shared-link path is used only with LinksWithFind, a lookup link in
                        ' either direction, and a field not flagged LookupID.
                        If mLinksWithFind AndAlso
                            ((lRefField.LinkAttributes And sSAFField_LinkLookupTo) <> 0 OrElse
                             (lRefField.LinkAttributes And sSAFField_LinkLookupFrom) <> 0) AndAlso
                            Not CBool(lRefField.Attributes(ISAFFieldAttributeEnum.sSAFField_LookupID)) Then

                            ' One link object per LinkObject name is kept in the shared cache; a
                            ' new one is set to read distinct rows sorted by ID, then initialised
                            ' and stored for later reads.
                            If mCachedLinks.ContainsKey(lRefField.LinkObject) Then
                                lLinkOb = mCachedLinks.Item(lRefField.LinkObject)
                            Else
                                On Error GoTo LErrHandler
                                lLinkOb = mSAFConnect.Parent.NewObject(lRefField.LinkObject)
                                lLinkOb.let_Attributes(ISAFObjectAttributeEnum.DistinctColumns, True)
                                lLinkOb.let_Attributes(ISAFObjectAttributeEnum.sSAFObj_ForceSort, "ID")
                                lLinkOb.Init()
                                mCachedLinks.Add(lRefField.LinkObject, lLinkOb)
                            End If
                            On Error GoTo LErrHandler

                            ' LastRec then NextRec moves the shared object beyond its last row, so
                            ' a reader finds no current link row.
                            If lLinkOb.EOF = False Then
                                lLinkOb.LastRec()
                                lLinkOb.NextRec()
                            End If
                            lVal = lLinkOb
                            lLinkOb = Nothing
                            lRefField = Nothing
                            GoTo LLinkSet
                        End If

                        ' Without the shared-link path, the parent's own value for the chapter
                        ' column is returned.
                        lVal = mParent.Field(pIndex)
LLinkSet:
                    End If
                End If

                GoTo LExit
            End If

            If Len(pIndex) = 0 Then GoTo LExit

            ' Names starting with '@' are derived values held in the row cache; the default
            ' property fetches or returns them.
            If AscW(pIndex) = 64 Then

                lVal = Me(pIndex)
                GoTo LExit

            ElseIf InStr(1, pIndex, ".") > 0 Then

                ' A dotted name is first looked up in the row cache; only a miss leads to a
                ' lookup.
                lVal = Field(pIndex)

                If IsNothing(lVal) Then

                    ' An unchanged existing row can be read from the parent itself once SyncRow
                    ' has moved the parent to this row.
                    If mRec(mIndex).IsUpdated = False AndAlso mRec(mIndex).IsAdded = False Then

                        SyncRow()
                        lVal = mParent.Field(pIndex)

                    Else

                        lIndex = InStr(1, pIndex, ".")

                        ' Names with more than one dot, or with a bracket, skip the GetLinkValue
                        ' request.
                        If InStr(1, pIndex, ".") <> InStrRev(pIndex, ".") OrElse InStr(1, pIndex, "(") > 0 Then
                            GoTo LGetValue
                        Else
                            ' Otherwise the parent is asked through GetLinkValue for the column
                            ' after the dot, keyed by this row's link value. Example: for
                            ' "CUSTOMER.NAME" the key is this row's value of the field named by
                            ' the CUSTOMER field's link property.
                            lParam = mSAFConnect.Parent.newISAFParams
                            lValue = Me(mFields(Left(pIndex, lIndex - 1)).LinkProperty.Value)
                        End If

                        ' An empty or zero key means there is no linked row, so the result stays
                        ' Nothing and is not cached.
                        If IsNothing(lValue) OrElse CStr(lValue) = "" OrElse CInt(lValue) = 0 Then
                            GoTo LExit
                        Else
                            ParamsValue(lParam, "ID") = CInt(lValue)
                        End If

                        ParamsValue(lParam, "Index") = pIndex

                        ' With no parent, the link object path below is used instead.
                        If mParent Is Nothing Then
                            GoTo LGetValue
                        Else
                            lVal = mParent.Execute("GetLinkValue", lParam)
                        End If
                        lParam = Nothing

                        ' DBNull from the parent falls through to the link object path; any other
                        ' value is used as it is.
                        If IsDBNull(lVal) Then
                        Else
                            GoTo LFieldSet
                        End If

LGetValue:
                        ' Bracketed names give Nothing here; others are read from the link object
                        ' returned for the part before the dot, which gives Nothing at EOF.
                        If InStr(1, pIndex, "(") > 0 Then
                            lVal = Nothing
                        Else
                            lLinkOb = Me(Left(pIndex, lIndex - 1))
                            If lLinkOb.EOF Then
                                lVal = Nothing
                            Else
                                lVal = lLinkOb.Field(Mid(pIndex, lIndex + 1))
                            End If
                            ' A link object made only for this read is flagged CloseInParent;
                            ' shared ones from the link cache are not flagged.
                            If mLinksWithFind = False Then lLinkOb.let_Attributes(ISAFObjectAttributeEnum.sSAFObj_CloseInParent, True)

                            lLinkOb = Nothing
                        End If

LFieldSet:

                    End If

                    ' The result is cached with WriteField, which does not flag the row or slot as
                    ' updated. A Nothing or DBNull result is not stored into an empty slot, so the
                    ' lookup is retried on the next read.
                    Me.WriteField(pIndex) = lVal

                End If

            Else

                ' Plain columns are read through the default property; column types other than
                ' these two yield Nothing.
                If mFields(pIndex).FType < SAFDataType.sADODB_Chapter Then

                    lVal = Me(pIndex)

                ElseIf mFields(pIndex).FType = SAFDataType.sADODB_Chapter Then

                    lRefField = mFields(pIndex)
                    With lRefField

                        ' The local key that selects linked rows is this row's value of the field
                        ' named by the link property.
                        lLinkIndex = Me(.LinkProperty.Value)

                        If mLinksWithFind AndAlso
                            ((.LinkAttributes And sSAFField_LinkLookupTo) <> 0 OrElse
                             (.LinkAttributes And sSAFField_LinkLookupFrom) <> 0) AndAlso
                            Not CBool(.Attributes(ISAFFieldAttributeEnum.sSAFField_LookupID)) Then

                            If mCachedLinks.ContainsKey(.LinkObject) Then
                                lLinkOb = mCachedLinks.Item(.LinkObject)
                            Else
                                On Error GoTo LErrHandler
                                lLinkOb = mSAFConnect.Parent.NewObject(.LinkObject)
                                lLinkOb.let_Attributes(ISAFObjectAttributeEnum.DistinctColumns, True)
                                lLinkOb.let_Attributes(ISAFObjectAttributeEnum.sSAFObj_ForceSort, "ID")
                                lLinkOb.Init()
                                mCachedLinks.Add(.LinkObject, lLinkOb)
                            End If
                            On Error GoTo LErrHandler

                            ' With a nonzero key, the shared object is moved to the matching row,
                            ' using Find when it is not already there; no match, or a zero key,
                            ' leaves it past its last row. Because the object is shared, a later
                            ' read of the same link type moves it again.
                            If lLinkIndex <> 0 Then
                                ' AT LOOKUP, it may not exist - DO IT LIKE A FIND
                                If CInt(lLinkOb.Field(.LinkProperty.Name)) <> lLinkIndex Then
                                    If lLinkOb.Find(.LinkProperty.Name & "=" & lLinkIndex) = False Then
                                        If lLinkOb.EOF = False Then
                                            lLinkOb.LastRec()
                                            lLinkOb.NextRec()
                                        End If
                                    End If
                                End If
                            Else
                                If lLinkOb.EOF = False Then
                                    lLinkOb.LastRec()
                                    lLinkOb.NextRec()
                                End If
                            End If

                            lVal = lLinkOb
                            lLinkOb = Nothing
                            lRefField = Nothing
                            GoTo LExit
                        End If

                        ' Otherwise a new link object is built on every read. This cache becomes
                        ' its parent, its query, local query name and sort come from the field
                        ' definition, and its link property takes this row's key before Init loads
                        ' it.
                        lLinkOb = CreateSAFObject(.LinkObject)
                        lLinkOb.Parent = Me

                        lLinkOb.let_Attributes(ISAFObjectAttributeEnum.ReferencingField, lRefField.LinkProperty)
                        lLinkOb.let_Attributes(ISAFObjectAttributeEnum.QueryToExecute, .LinkQuery)

                        ' Example: a parent of class SAFOrder with a field named Lines gives
                        ' "QSAFORDER_LINES".
                        lLinkOb.let_Attributes(ISAFObjectAttributeEnum.sSAFObj_LocalQueryObj, "Q" & UCase(mTableName) & "_" &
                            UCase(.Name))

                        lLinkOb.let_Attributes(ISAFObjectAttributeEnum.sSAFObj_ForceSort, .LinkOrder)

                        With .LinkProperty
                            lLinkProp = lLinkOb.LinkProperty
                            lLinkProp.Name = .Name
                            lLinkProp.ParentName = .Value
                            lLinkProp.FType = .FType
                            ' An empty key becomes "" for string links and "0" otherwise.
                            ' GetPropertyValue returns Nothing off a row or on DBNull, and Nothing
                            ' also compares equal to "".
                            lStr = GetPropertyValue(lRefField.LinkProperty)
                            lLinkProp.Value =
                            If(lStr = "", If(.FType = SAFDataType.sADODB_String, "", "0"), lStr)
                        End With

                        lLinkOb.Init()

                    End With

                    lVal = lLinkOb
                    lLinkOb = Nothing
                    lRefField = Nothing
                    lLinkProp = Nothing

                End If

            End If

LExit:

            inProcField = False

            Return lVal

LErrHandler:
            inProcField = False
            sIndexProcessing = ""
            Select Case ErrHandler(mSAFType & "(Cached) -> Field_Get(" & pIndex & ")")
                Case ErrorResumeEnum.sResume
                    Resume
                Case ErrorResumeEnum.sResumeNext
                    Resume Next
                    Exit Property
            End Select
        End Get
        Set(pValue As Object)

            ' A params object passed as the value is unwrapped through its default item before the
            ' checks below.
            If TypeName(pValue) = "SAFParams" Then
                pValue = CType(pValue, Mellaria.SAF.SAFParamsTypeLib.ISAFParams)("")
            End If

            ' Object references other than strings and arrays, for names not starting with '@', go
            ' straight to the row cache, with no read-only or write-once checks, and only when on
            ' a row.
            If IsReference(pValue) AndAlso AscW(pIndex) <> 64 AndAlso TypeOf pValue IsNot String _
            AndAlso TypeOf pValue IsNot Array Then

                On Error GoTo LErrSet

                If mIsBOF = False AndAlso mIsEOF = False Then
                    Me.Field(pIndex) = pValue
                End If
                Exit Property
LErrSet:
                Select Case ErrHandler(mSAFType & "(Cached) -> Field_Set(" & pIndex & ")")
                    Case ErrorResumeEnum.sResume
                        Resume
                    Case ErrorResumeEnum.sResumeNext
                        Resume Next
                End Select
                Exit Property

            End If

            On Error GoTo LErrHandler

            Dim lField As ISAFField

            ' Off a row the write is dropped without an error.
            If mIsBOF = False AndAlso mIsEOF = False Then

                ' '@' and dotted names skip the field-definition checks.
                If AscW(pIndex) = 64 Then
                ElseIf InStr(1, pIndex, ".") > 0 Then
                Else

                    If Not mFields Is Nothing Then

                        'this MEANS that there is no Fields.Add for pIndex
                        On Error Resume Next
                        lField = mFields(pIndex)

                        ' A name with no field definition is dropped silently, because the failed
                        ' lookup leaves lField as Nothing.
                        If lField Is Nothing Then Exit Property
                        On Error GoTo LErrHandler

                        ' Read-only fields need AllowAllWrites or the field's FieldIsWritable
                        ' flag. Otherwise the error is raised straight to the caller, bypassing
                        ' ErrHandler because On Error GoTo 0 comes first.
                        If lField.Attributes(ISAFFieldAttributeEnum.FieldIsReadOnly) Then
                            If mAllowAllWrites = False AndAlso Not CBool(lField.Attributes(ISAFFieldAttributeEnum.FieldIsWritable)) Then

                                On Error GoTo 0
                                Err.Clear()
                                Err.Source = "SAFServer"
                                Err.Description = "Field is read-only!"
                                Err.Raise(-2147220981)

                                Exit Property

                            End If

                        End If

                        If lField.Attributes(ISAFFieldAttributeEnum.FieldIsWriteOnce) Then
                            ' Write-once applies outside AddNew when the row cache already holds a
                            ' value. Only the cache is checked, so a column never read in this row
                            ' counts as empty.
                            If mIsAdding = False AndAlso Not IsNothing(Field(pIndex)) Then

                                If mAllowAllWrites = False AndAlso
                                Not CBool(lField.Attributes(ISAFFieldAttributeEnum.FieldIsWritable)) Then

                                    On Error GoTo 0
                                    Err.Clear()
                                    Err.Source = "SAFServer"
                                    Err.Description = "Field is write-once!"
                                    Err.Raise(-2147220982)

                                    Exit Property

                                End If

                            End If
                        End If
                        ' FieldIsWritable is cleared on the field definition after each checked
                        ' write, so setting it permits a single write.
                        lField.Attributes(ISAFFieldAttributeEnum.FieldIsWritable) = False

                        lField = Nothing

                    End If

                End If

                ' Accepted values are stored through the private setter, which flags the row and
                ' the slot as updated.
                Me.Field(pIndex) = pValue

            End If

            Exit Property
LErrHandler:

            Select Case ErrHandler(mSAFType & "(Cached) -> Field_Let(" & pIndex & "," &
                If(IsDBNull(pValue), "NULL", CStr(pValue)) & ")")

                Case ErrorResumeEnum.sResume
                    Resume
                Case ErrorResumeEnum.sResumeNext
                    Resume Next
            End Select

        End Set
    End Property

    Private Property Bookmark As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
        Get

            On Error GoTo LErrHandler

            If mIsEOF = False AndAlso mIsBOF = False Then
                ' Returns the row's Index, not its slot, so a bookmark still finds the row after
                ' Order has sorted mRec.
                Return mRec(mIndex).Index
            End If

            Return Nothing

LErrHandler:
            Select Case ErrHandler(mSAFType & "(Cached) -> Bookmark_Get()")
                Case ErrorResumeEnum.sResume
                    Resume
                Case ErrorResumeEnum.sResumeNext
                    Resume Next
                    Exit Property
            End Select
        End Get
        Set(pValue As Object)

            On Error GoTo LErrHandler

            ' Non-numeric values and an empty cache are ignored.
            If Not IsNumeric(pValue) Then Exit Property
            If mIsBOF AndAlso mIsEOF Then Exit Property

            Dim lIndex As Integer

            lIndex = mIndex

            ' A negative value puts the position before the first row, and one past the last slot
            ' puts it after the last row; mIndex is left as it was in both cases.
            If CInt(pValue) < 0 Then ' - BOF AKA FirstRec() or LastRec()
                mIsBOF = True
                mIsEOF = False
            ElseIf CInt(pValue) > UBound(mRec) Then ' - EOF
                mIsBOF = False
                mIsEOF = True
            Else
                ' Unordered, the value is used as the slot directly. Ordered, the slots are
                ' searched for the row whose Index matches; example: after sorting, the row loaded
                ' third has Index 2 wherever it now sits.
                If Len(mOrder) = 0 Then
                    mIndex = pValue
                Else
                    For mIndex = 0 To UBound(mRec)
                        If mRec(mIndex).Index = CInt(pValue) Then Exit For
                    Next
                End If

                mIsBOF = False
                mIsEOF = False

                ' A filtered-out target keeps the previous slot as the current row.
                If mRec(mIndex).IsFilteredOut Then mIndex = lIndex
            End If

            Exit Property

LErrHandler:
            Select Case ErrHandler(mSAFType & "(Cached) -> Bookmark_Let(" &
                If(IsDBNull(pValue), "NULL", If(IsNothing(pValue), "Empty", CStr(pValue))) & ")")
                Case ErrorResumeEnum.sResume
                    Resume
                Case ErrorResumeEnum.sResumeNext
                    Resume Next
                    Exit Property
            End Select
        End Set
    End Property

    'the EOF/BOF status, or positional status 
    Private ReadOnly Property BOF As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mIsBOF
        End Get
    End Property

    Private ReadOnly Property EOF As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mIsEOF
        End Get
    End Property

    Private Property Order As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
        Get
            Return mOrder
        End Get
        Set(Value As String)

            Dim lArr() As String = Nothing
            Dim lIndex As Integer
            Dim i As Integer
            Dim lParam As Mellaria.SAF.SAFParamsTypeLib.ISAFParams

            On Error GoTo LErrHandler

            ' The order text is stored upper-cased and trimmed, and Order returns it in that form.
            mOrder = UCase(Trim(Value))

            ' With at most one row there is nothing to sort, so the position just returns to the
            ' first row.
            If UBound(mRec) = 0 Then
                ISAFObject_FirstRec()
                Exit Property
            End If

            If Len(mOrder) > 0 Then

                ' Terms are split on commas, and a term containing " DESC" sorts descending and is
                ' cut at that point. Example: "name desc, id" becomes NAME descending, then ID
                ' ascending.
                lArr = Split(mOrder, ",")
                lIndex = UBound(lArr)

                ReDim mOrderDesc(lIndex)
                ReDim mOrderTypes(lIndex)

                lParam = mSAFConnect.Parent.newISAFParams

                For i = 0 To lIndex

                    If InStr(1, lArr(i), " DESC") > 0 Then
                        mOrderDesc(i) = True
                        lArr(i) = Left(lArr(i), InStr(1, lArr(i), " DESC") - 1)
                    End If

                    lArr(i) = Trim(lArr(i))

                    ' Without a parent, dotted terms compare as text and the others use this
                    ' object's field types. With a parent, the parent reports each type through
                    ' LinkedFieldType.
                    If mParent Is Nothing Then

                        If InStr(1, lArr(i), ".") > 0 Then
                            mOrderTypes(i) = SAFDataType.sADODB_String
                        Else
                            mOrderTypes(i) = mFields(lArr(i)).FType
                        End If

                    Else

                        ParamsValue(lParam, "Field") = lArr(i)
                        mOrderTypes(i) = mParent.Execute("LinkedFieldType", lParam)

                    End If

                Next

            Else

                ' Clearing the order sorts by Index alone, as an integer, which restores load and
                ' add order.
                lIndex = 0
                ReDim mOrderDesc(0)
                ReDim mOrderTypes(0)
                mOrderTypes(0) = SAFDataType.sADODB_Integer

            End If

            ' mIndex is the loop counter, so the default property reads each row's keys, which are
            ' stored in OrderMap before sorting.
            For mIndex = 0 To UBound(mRec)
                ReDim mRec(mIndex).OrderMap(lIndex)

                If Len(mOrder) = 0 Then
                    mRec(mIndex).OrderMap(0) = mRec(mIndex).Index
                Else
                    For i = 0 To lIndex
                        mRec(mIndex).OrderMap(i) = Me(lArr(i))
                    Next
                End If

            Next

            ' Sorting moves whole rows, cached values included, and then the position returns to
            ' the first visible row.
            QSort()
            ISAFObject_FirstRec()

            Exit Property
LErrHandler:

            Select Case ErrHandler(mSAFType & "(Cached) -> Order_Let(" & Value & ")")
                Case ErrorResumeEnum.sResume
                    Resume
                Case ErrorResumeEnum.sResumeNext
                    Resume Next
                    Exit Property
            End Select
        End Set
    End Property

    Private Property Filter As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mFilter
        End Get
        Set(Value As String)

            On Error GoTo LErrHandler

            mFilter = Trim(Value)

            Dim i As Integer
            Dim lEval As CacheEvaluator

            ' An empty text clears every row's flag; the trimmed text is what Filter returns.
            If Len(mFilter) = 0 Then ' remove filter
                For i = 0 To UBound(mRec)
                    mRec(i).IsFilteredOut = False
                Next

                mIsFiltered = False
            Else
                ' The expression is parsed once and then evaluated against this object, with
                ' mIndex as the loop counter, so the evaluator's reads through the default
                ' property see each row in turn.
                lEval = New CacheEvaluator
                lEval.handleCast = True

                If lEval.ParseExpression(mFilter, True, True) = 0 Then
                    For mIndex = 0 To UBound(mRec)
                        If lEval.DoEvaluate(Me) Then mRec(mIndex).IsFilteredOut = False Else _
                        mRec(mIndex).IsFilteredOut = True
                    Next
                Else
                    ' A parse failure is raised straight to the caller with the evaluator's
                    ' message, after mFilter has already taken the new text.
                    On Error GoTo 0

                    Err.Raise(-2147220886, Description:="Error evaluating '" & Value & "': " & lEval.ErrMsg)
                End If

                lEval = Nothing
                mIsFiltered = True
            End If

            ' The flags are reset before FirstRec so that it runs. If no row passes the filter,
            ' FirstRec sets both flags and the cache reads as empty until the filter is cleared.
            If mIsEmpty = False Then mIsBOF = False : mIsEOF = False

            ISAFObject_FirstRec()

            Exit Property
LErrHandler:
            Select Case ErrHandler(mSAFType & "(Cached) -> Filter_Let(" & Value & ")")
                Case ErrorResumeEnum.sResume
                    Resume
                Case ErrorResumeEnum.sResumeNext
                    Resume Next
                    Exit Property
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Query text is ignored and reads back as empty.
    ''' </summary>
    Private Property Query As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
        Get
            Return ""
        End Get
        Set(Value As String)

            'QUERIES should NEVER BE PASSED TO A CACHED OBJECT

        End Set
    End Property


    Private ReadOnly Property Count As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
        Get

            Dim lCount As Integer

            On Error GoTo LErrHandler

            Dim i As Integer

            ' An empty cache gives 0, a filter counts only visible rows, and otherwise every slot
            ' counts. Deleted rows are counted here; Execute("ActualRowCount") leaves them out.
            If mIsBOF AndAlso mIsEOF Then
                Return 0
            ElseIf mIsFiltered Then
                For i = 0 To UBound(mRec)
                    If Not mRec(i).IsFilteredOut Then
                        lCount = lCount + 1
                    End If
                Next
                Return lCount
            Else
                Return UBound(mRec) + 1
            End If

            Exit Property
LErrHandler:
            Select Case ErrHandler(mSAFType & "(Cached) -> Count()")
                Case ErrorResumeEnum.sResume
                    Resume
                Case ErrorResumeEnum.sResumeNext
                    Resume Next
                    Exit Property
            End Select

        End Get
    End Property

    Private ReadOnly Property Attributes(pIndex As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes

        Get
            Dim lRecCount As Integer
            Dim lPos As Integer
            Dim i As Integer
            Dim lParam As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
            Dim lVal As Object = Nothing

            Static sDeepCount As Integer

            On Error GoTo LErrHandler

            'don't want to have more than 30 in the stack of the same attribute being processed
            ' it's just plain wrong
            If sDeepCount > 30 Then Return Nothing

            ' The counter counts nested calls for any attribute, not only the same one, and it is
            ' undone both on return and on error.
            sDeepCount += 1

            Select Case pIndex
                ' Moving to first or last asks the parent's MoveRow with this object and the
                ' direction, so it needs a parent.
                Case ISAFObjectAttributeEnum.sObjMoveToFirst, ISAFObjectAttributeEnum.sObjMoveToLast

                    lParam = mSAFConnect.Parent.newISAFParams
                    ParamsValue(lParam, "OB") = Me
                    ParamsValue(lParam, "Direction") = pIndex
                    lVal = mParent.Execute("MoveRow", lParam)
                Case ISAFObjectAttributeEnum.ReadOnly
                    lVal = mReadOnly
                Case ISAFObjectAttributeEnum.RowCount
                    lVal = mRowCount
                Case ISAFObjectAttributeEnum.UseIDSort
                    lVal = mUseID
                ' Row flags are read under Resume Next, so with no current slot (mIndex -1) they
                ' come back as Nothing.
                Case ISAFObjectAttributeEnum.IsDeleted
                    On Error Resume Next
                    lVal = mRec(mIndex).IsDeleted
                Case ISAFObjectAttributeEnum.IsAdded
                    On Error Resume Next
                    lVal = mRec(mIndex).IsAdded
                Case ISAFObjectAttributeEnum.IsUpdated
                    On Error Resume Next
                    lVal = mRec(mIndex).IsUpdated
                ' Parent link of the current row: its ID with UseIDSort, otherwise its parent
                ' bookmark.
                Case ISAFObjectAttributeEnum.ParentBookmark
                    On Error Resume Next
                    If mUseID Then
                        lVal = mRec(mIndex).ID
                    Else
                        lVal = mRec(mIndex).Bookmark
                    End If
                Case ISAFObjectAttributeEnum.IsValid
                    On Error Resume Next
                    lVal = mRec(mIndex).IsValid
                Case ISAFObjectAttributeEnum.ErrorDescription
                    lVal = mErrorDescription
                Case ISAFObjectAttributeEnum.LinksWithFind
                    lVal = mLinksWithFind
                ' Percent through the rows: 0 before the first and 100 after the last. Unfiltered,
                ' 4 rows at slot 1 give 2/4*100-1 = 49. Filtered, with slots 1 and 3 hidden and
                ' current slot 4, two visible rows precede it out of three, giving 3/3*100 = 100.
                Case ISAFObjectAttributeEnum.sObjPercentDone

                    If mIsBOF Then
                        lVal = 0
                    ElseIf mIsEOF Then
                        lVal = 100
                    Else
                        If mIsFiltered Then

                            For i = 0 To UBound(mRec)
                                If i = mIndex Then lPos = lRecCount
                                If mRec(i).IsFilteredOut = False Then
                                    lRecCount += 1
                                End If

                            Next

                            lVal = ((lPos + 1) / lRecCount) * 100
                        Else
                            lVal = ((mIndex + 1) / (UBound(mRec) + 1)) * 100 - 1
                        End If
                    End If

                ' Zero-based position among the visible rows, or 0 off a row. With slots 1 and 3
                ' hidden and current slot 4, the result is 2.
                Case ISAFObjectAttributeEnum.CurrentIndex

                    If mIsBOF OrElse mIsEOF Then
                        lVal = 0
                    Else
                        If mIsFiltered Then

                            For i = 0 To UBound(mRec)
                                If i = mIndex Then

                                    lPos = lRecCount
                                    Exit For
                                End If

                                If mRec(i).IsFilteredOut = False Then
                                    lRecCount += 1
                                End If
                            Next
                            lVal = lPos

                        Else
                            lVal = mIndex
                        End If
                    End If

                ' With a filter, the first visible row is found by moving there and back, and
                ' mIndex is restored afterwards.
                Case ISAFObjectAttributeEnum.IsFirstRow
                    lVal = False

                    If mIsBOF = False AndAlso mIsEOF = False Then

                        If mIsFiltered Then
                            i = mIndex

                            ISAFObject_FirstRec()

                            lVal = (i = mIndex)

                            mIndex = i
                        Else
                            lVal = (mIndex = 0)
                        End If
                    End If

                Case ISAFObjectAttributeEnum.IsLastRow
                    lVal = False

                    If mIsBOF = False AndAlso mIsEOF = False Then
                        If mIsFiltered Then
                            i = mIndex
                            ISAFObject_LastRec()
                            lVal = (i = mIndex)
                            mIndex = i
                        Else
                            lVal = (mIndex = UBound(mRec))
                        End If
                    End If
                Case ISAFObjectAttributeEnum.ReferencingField
                    lVal = mReferencingField
                Case ISAFObjectAttributeEnum.SoftWrite
                    lVal = mSoftWrite

                ' Other attributes come from the parent, or are Nothing when there is none.
                Case Else

                    If Not mParent Is Nothing Then lVal = mParent.Attributes(pIndex)

            End Select

            sDeepCount -= 1
            Return lVal
LErrHandler:
            sDeepCount -= 1
            Select Case ErrHandler(mSAFType & "(Cached)" & " -> Attributes_Get(" & CStr(pIndex) & ")")
                Case ErrorResumeEnum.sResume
                    Resume
                Case ErrorResumeEnum.sResumeNext
                    Resume Next
                    Exit Property
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Sets the options that Attributes reads back, and the two that only the code reads:
    ''' AllowAllWrites and ForceLinkRequery. Other attributes are set on the parent.
    ''' </summary>
    Private Sub let_Attributes(pIndex As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum, pValue As Object) Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.let_Attributes

        On Error GoTo LErrHandler

        Select Case pIndex
            ' ReadOnly, RowCount, UseIDSort and LinksWithFind shape the load done by the Parent
            ' setter, so they take effect at the next assignment of Parent or the next local
            ' Requery.
            Case ISAFObjectAttributeEnum.ReadOnly
                mReadOnly = pValue
            Case ISAFObjectAttributeEnum.RowCount
                mRowCount = pValue
            Case ISAFObjectAttributeEnum.UseIDSort
                mUseID = pValue
            Case ISAFObjectAttributeEnum.LinksWithFind
                mLinksWithFind = pValue
            Case ISAFObjectAttributeEnum.ReferencingField
                mReferencingField = pValue
            Case ISAFObjectAttributeEnum.SoftWrite
                mSoftWrite = pValue
            Case ISAFObjectAttributeEnum.AllowAllWrites
                mAllowAllWrites = pValue
            Case ISAFObjectAttributeEnum.ForceLinkRequery
                mForceLinkRequery = pValue
            Case Else
                If Not mParent Is Nothing Then mParent.let_Attributes(pIndex, pValue)
        End Select

        Exit Sub
LErrHandler:
        Select Case ErrHandler(mSAFType & "(Cached) -> Attributes_Let(" & CStr(pIndex) & ")")
            Case ErrorResumeEnum.sResume
                Resume
            Case ErrorResumeEnum.sResumeNext
                Resume Next
        End Select
    End Sub

    Private ReadOnly Property Fields As Mellaria.SAF.SAFTypeLibNET.ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
        Get
            On Error GoTo LErrHandler

            ' Without a parent and without fields, a minimal list holding only an integer primary
            ' key ID is built once and kept.
            If mFields Is Nothing Then
                If mParent Is Nothing Then

                    mFields = New Mellaria.SAF.SAFSQLServer.SAFSQLFields

                    Dim lField As Mellaria.SAF.SAFTypeLibNET.ISAFField

                    lField = mFields.newField
                    With lField
                        .Name = "ID"
                        .FType = SAFDataType.sADODB_Integer
                        .Attributes(ISAFFieldAttributeEnum.PrimaryKey) = True
                    End With

                    mFields.Add(lField)

                End If
            End If

            Return mFields

LErrHandler:
            Select Case ErrHandler(mSAFType & "(Cached) -> Fields_Get()")
                Case ErrorResumeEnum.sResume
                    Resume
                Case ErrorResumeEnum.sResumeNext
                    Resume Next
                    Exit Property
            End Select
        End Get
    End Property

    Private Property SAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(Value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value
        End Set
    End Property

    Private ReadOnly Property LinkProperty As Mellaria.SAF.SAFTypeLibNET.ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Static sAttribProcessing As Boolean
            ' The static flag returns Nothing on re-entry, so an object chain that leads back here
            ' ends instead of looping. Otherwise the parent's link property is returned, or
            ' Nothing without a parent, through assignment to the property name.
            If sAttribProcessing Then
                Return Nothing
            Else
                sAttribProcessing = True

                If Not mParent Is Nothing Then
                    LinkProperty = mParent.LinkProperty
                Else
                    LinkProperty = Nothing
                End If

                sAttribProcessing = False
            End If
        End Get
    End Property

    Private ReadOnly Property SAFType As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
        Get
            Return mSAFType
        End Get
    End Property

    Private ReadOnly Property IsValid As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            Return mValid
        End Get
    End Property

    Private Property Tag As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
        Set(Value As Object)
            mTag = Value
        End Set
        Get
            Return mTag
        End Get
    End Property

    ''' <summary>
    ''' Default property and main read path. A value is fetched at most once per row and slot, then
    ''' served from the row cache; misses, errors and Nothing are replaced by an empty value for the
    ''' column's type.
    ''' </summary>
    Default Public ReadOnly Property ReadField(pIndex As String) As Object
        Get
            Dim lIdx As Integer
            Dim lType As Mellaria.SAF.SAFTypeLibNET.SAFDataType
            Dim lArr() As String
            Dim lID As Integer
            Dim lOb As Mellaria.SAF.SAFTypeLibNET.ISAFObject
            Dim lParam As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
            Dim lVal As Object = Nothing

            On Error GoTo LDefault

            ' A read-only cache outside a load fetches nothing and substitutes no default, so an
            ' unread column gives Nothing.
            If mReadOnly AndAlso Not mForceRead Then
                Return Field(pIndex)
            End If

            ' Asking for a new name adds it to the shared field map, and this row's arrays grow to
            ' match.
            lIdx = FieldIndex(pIndex)

            With mRec(mIndex)

                If lIdx > UBound(.Fields) Then
                    ReDim Preserve .Fields(lIdx)
                    ReDim Preserve .Updated(lIdx)
                End If

                ' Only an empty slot is fetched; a cached value, including one written but not yet
                ' sent to the parent, is returned as it is.
                If IsNothing(.Fields(lIdx)) Then

                    If AscW(pIndex) = 64 Then

                        ' '@' names of the form "@table#column#keyfield" run a one-row read-only
                        ' query selecting the column from the table where ID equals this row's key
                        ' field. Example: "@T#NAME#IDT" with IDT 7 selects NAME from T where ID=7.
                        ' A zero key runs nothing, and other '@' names, such as "@@ID", only get
                        ' values through writes.
                        lArr = Split(Mid(pIndex, 2), "#")

                        If UBound(lArr) = 2 Then

                            lID = Me(lArr(2))

                            If lID <> 0 Then
                                lOb = mSAFConnect.Parent.InitObject("SELECT " & lArr(1) & " AS FValue FROM " & lArr(0) &
                                    " WHERE ID=" & lID, "", "", "", SAFRecordSetType.sSAFReadOnlyRecordSet)
                                .Fields(lIdx) = lOb.Field("FValue")
                                lOb = Nothing
                            End If

                        End If

                    Else

                        ' With UseIDSort the parent is moved to the row by Find, and a row it
                        ' cannot find gives Nothing directly, skipping the typed default. An ID of
                        ' 0, as on added rows, fetches nothing, so the default applies.
                        If mUseID Then
                            If .ID <> 0 Then
                                If Not mParent.Find("ID=" & .ID) Then
                                    Return lVal
                                End If
                                .Fields(lIdx) = mParent.Field(pIndex)
                            End If
                        Else
                            ' Existing rows move the parent to their bookmark, which replaces the
                            ' parent's current position.
                            If Not IsNothing(.Bookmark) AndAlso Not .IsAdded Then
                                mParent.Bookmark = .Bookmark
                                .Fields(lIdx) = mParent.Field(pIndex)
                            ElseIf Not IsNothing(.Bookmark) AndAlso .IsAdded AndAlso pIndex = "ID" Then
                                .Fields(lIdx) = Field("@@ID")
                            ElseIf pIndex.IndexOf(".", StringComparison.Ordinal) >= 0 Then
                                .Fields(lIdx) = ISAFObject_Field(pIndex)
                            End If
                        End If

                    End If

                End If

                lVal = .Fields(lIdx)

            End With

            ' Before this line any error jumps to LDefault, so a failed fetch yields a typed
            ' default instead of an error; from here on, errors are ignored.
            On Error Resume Next

            If IsNothing(lVal) Then
                GoTo LDefault
            End If

            Return lVal

LDefault:
            ' '@' names default to Nothing. Dotted names take the linked column's type from
            ' LinkedFieldType, and plain names use the field type, taken from the parent's fields
            ' when there is a parent.
            If AscW(pIndex) = 64 Then
                Return Nothing
            ElseIf InStr(1, pIndex, ".") > 0 Then
                lParam = mSAFConnect.Parent.newISAFParams
                ParamsValue(lParam, "Field") = pIndex
                If Not mParent Is Nothing Then
                    lType = mParent.Execute("LinkedFieldType", lParam)
                Else
                    lType = ISAFObject_Execute("LinkedFieldType", lParam)
                End If
            Else
                If mParent Is Nothing Then
                    lType = Me.Fields(pIndex).FType
                Else
                    lType = mParent.Fields(pIndex).FType
                End If
            End If

            ' Example: an unread or failing text or memo column gives "", a date column gives 1
            ' January 1900, and anything else gives 0.
            Select Case lType
                Case SAFDataType.sADODB_String, SAFDataType.sADODB_Memo
                    lVal = ""
                Case SAFDataType.sADODB_Date, SAFDataType.sADODB_DateTime
                    lVal = #1/1/1900#
                Case Else
                    lVal = 0
            End Select

            Return lVal
        End Get
    End Property

    ''' <summary>
    ''' Cache-only access to the current row. Reading never touches the parent and gives Nothing for
    ''' an unread slot or on any error; writing only updates the cache.
    ''' </summary>
    Private Property Field(pIndex As String) As Object
        Get
            On Error GoTo LErrHandler

            ' Even a read registers an unknown name in the field map.
            Dim lIdx As Integer = FieldIndex(pIndex)

            With mRec(mIndex)
                If lIdx <= UBound(.Fields) Then
                    Return .Fields(lIdx)
                End If
            End With

            Return Nothing

LErrHandler:
        End Get
        Set(Value As Object)
            Dim lIdx As Integer

            ' Object references, other than strings and arrays, under non-'@' names: a Boolean
            ' column stores 0 instead of the object, and the row and slot are flagged updated.
            If IsReference(Value) AndAlso AscW(pIndex) <> 64 AndAlso TypeOf Value IsNot String AndAlso TypeOf Value IsNot Array Then

                lIdx = FieldIndex(pIndex)

                With mRec(mIndex)
                    If lIdx > UBound(.Fields) Then
                        ReDim Preserve .Fields(lIdx)
                        ReDim Preserve .Updated(lIdx)
                    End If

                    If mFields(pIndex).FType = SAFDataType.sADODB_Boolean Then
                        Value = 0
                    End If

                    .IsUpdated = True
                    .Fields(lIdx) = Value
                    .Updated(lIdx) = True
                End With

            Else

                ' Empty text written to a name starting with "ID", other than IDENTITYCODE, is
                ' stored as 0, and the comparison ignores case. Example: Field("IDPARENT") = ""
                ' stores 0.
                If Left(pIndex, 2) = "ID" AndAlso TypeName(Value) = "String" AndAlso pIndex <> "IDENTITYCODE" AndAlso CStr(Value) = "" Then
                    Value = 0
                End If

                lIdx = FieldIndex(pIndex)

                With mRec(mIndex)
                    If lIdx > UBound(.Fields) Then
                        ReDim Preserve .Fields(lIdx)
                        ReDim Preserve .Updated(lIdx)
                    End If

                    ' Writes to '@' names, such as the "@@ID" set by the private Update, do not
                    ' flag the row as updated, though the slot is still flagged.
                    If AscW(pIndex) <> 64 Then
                        .IsUpdated = True
                    End If

                    ' When the slot already holds a value, the new one is coerced to match.
                    ' Nothing or DBNull becomes Nothing for '@' and dotted names, "" over text and
                    ' 0 otherwise; "" over a non-text value becomes 0, and byte arrays are stored
                    ' as given. Example: a slot holding 5 written with DBNull stores 0; an empty
                    ' slot takes the value unchanged.
                    If Not IsNothing(.Fields(lIdx)) Then
                        If TypeName(Value) = "Byte()" Then
                        ElseIf IsNothing(Value) OrElse IsDBNull(Value) Then
                            If AscW(pIndex) = 64 OrElse InStr(1, pIndex, ".") > 0 Then
                                Value = Nothing
                            ElseIf TypeName(.Fields(lIdx)) = "String" Then
                                Value = ""
                            Else
                                Value = 0
                            End If
                        ElseIf CStr(Value) = "" AndAlso TypeName(.Fields(lIdx)) <> "String" Then
                            Value = 0
                        End If
                    End If

                    .Fields(lIdx) = Value
                    .Updated(lIdx) = True
                End With

            End If
        End Set
    End Property

    ''' <summary>
    ''' Fills the row cache without flagging the row or slot as updated; it is used for looked-up
    ''' link values and, with Nothing, by Requery. Nothing or DBNull into an empty slot stores
    ''' nothing, while Nothing over a cached '@' or dotted value empties the slot so the next read
    ''' fetches it again.
    ''' </summary>
    Private WriteOnly Property WriteField(pIndex As String) As Object
        Set(Value As Object)
            Dim lIdx As Integer = FieldIndex(pIndex)

            With mRec(mIndex)
                If lIdx > UBound(.Fields) Then
                    ReDim Preserve .Fields(lIdx)
                    ReDim Preserve .Updated(lIdx)
                End If

                If IsNothing(.Fields(lIdx)) Then
                    If IsNothing(Value) OrElse IsDBNull(Value) Then
                        Exit Property
                    End If
                ElseIf IsNothing(Value) OrElse IsDBNull(Value) Then
                    If AscW(pIndex) = 64 OrElse InStr(1, pIndex, ".") > 0 Then
                        Value = Nothing
                    ElseIf TypeName(.Fields(lIdx)) = "String" Then
                        Value = ""
                    Else
                        Value = 0
                    End If
                ElseIf CStr(Value) = "" AndAlso TypeName(.Fields(lIdx)) <> "String" Then
                    Value = 0
                End If

                .Fields(lIdx) = Value
            End With
        End Set
    End Property

    Public ReadOnly Property DBType As Mellaria.SAF.SAFTypeLibNET.DBTypeEnum
        Get
            ' Taken from the connection, so Parent or SAFConnect must have been assigned first.
            Return mSAFConnect.DBType
        End Get
    End Property

    'SECTION :  Methods
    '================================================================================

    Private Function ISAFObject_AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew

        ' Appends a blank row at the end of mRec, makes it current and flags it added; it reaches
        ' the parent only through Execute("UpdateBatch"). Field defaults, and with CanMoveRows a
        ' SortNo one above the current maximum, are written as pending changes.
        On Error GoTo LErrHandler

        Dim lField As ISAFField
        Dim lSortNo As Integer = 0

        If mCanMoveRows Then
            ' With no rows, the first SortNo is 1.
            If mIsBOF AndAlso mIsEOF Then
                lSortNo = 1
            Else
                ' AndAlso binds tighter than OrElse. This branch runs when this object is ordered
                ' by SortNo, or when it has no order and the parent is ordered by SortNo. Only
                ' then is the last row, or the first one under DESC, taken as the maximum. The scan
                ' below leaves the position at EOF before the new row is made current.
                If Left(mOrder, 6) = "SortNo" OrElse Len(mOrder) = 0 AndAlso Left(mParent.Order, 6) = "SortNo" Then
                    ' The match on "SortNo" works against the upper-cased mOrder because Option
                    ' Compare Text ignores case, and only the first order term is checked for
                    ' DESC. Example: "SORTNO DESC" reads the maximum from the first row.
                    If InStr(1, Split(If(Len(mOrder) > 0, mOrder, mParent.Order), ",")(0), " DESC", CompareMethod.Text) > 0 Then ISAFObject_FirstRec() Else ISAFObject_LastRec()
                    lSortNo = CInt(Me("SortNo")) + 1
                Else
                    ' Without such an order every row is scanned; navigation skips filtered-out
                    ' rows, so only visible rows count. Example: SortNo values 3, 7 and 5 give 8.
                    ISAFObject_FirstRec()
                    Do While Not mIsEOF
                        If CInt(Me("SortNo")) > lSortNo Then
                            lSortNo = CInt(Me("SortNo"))
                        End If
                        ISAFObject_NextRec()
                    Loop
                    lSortNo = lSortNo + 1
                End If
            End If
        End If

        ' The first add into an empty cache reuses the placeholder slot 0; later adds grow mRec by
        ' one.
        If mIsEmpty Then
            mIndex = 0
            mIsEmpty = False
        Else
            ReDim Preserve mRec(UBound(mRec) + 1)
            mIndex = UBound(mRec)
        End If

        ' Fresh arrays, so nothing left in a reused slot survives; Index starts equal to the new
        ' slot.
        ReDim mRec(mIndex).Fields(0)
        ReDim mRec(mIndex).Updated(0)
        mRec(mIndex).Index = mIndex
        mRec(mIndex).IsValid = True
        mRec(mIndex).IsAdded = True
        mIsAdding = True
        mIsBOF = False
        mIsEOF = False

        If lSortNo > 0 Then
            Field("SortNo") = lSortNo
        End If

        ' Clears the new row's derived values and requeries the link objects held by chapter field
        ' definitions against the new row, before the defaults are written.
        ISAFObject_Requery(True, False, False)

        If Not mFields Is Nothing Then
            For Each lField In mFields
                ' Defaults go through the private setter as text and flag the row as updated.
                If Len(lField.DefaultValue) > 0 Then
                    Field(lField.Name) = lField.DefaultValue
                End If
            Next
        End If

        Return True

LErrHandler:
        Select Case ErrHandler(mSAFType & "(Cached) -> AddNew")
            Case ErrorResumeEnum.sResume
                Resume
            Case ErrorResumeEnum.sResumeNext
                Resume Next
                Exit Function
        End Select
    End Function

    ''' <summary>
    ''' Only flags the current row as changed and ends adding. Writing back to the parent is done
    ''' row by row by the private Update, which Execute("UpdateBatch") runs on every row.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update

        On Error Resume Next

        ' The row is flagged so that the private Update copies its cached values to the parent
        ' even if none was written.
        If mIndex <> -1 Then
            mRec(mIndex).IsUpdated = True
        End If

        mIsAdding = False

        Return True

    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate

        On Error GoTo LErrHandler

        ' A row being added is marked deleted rather than removed: rows both added and deleted are
        ' never sent to the parent, and RemoveAddedDeletedRows drops them. The row stays current.
        If mIsAdding Then
            mRec(mIndex).IsDeleted = True
        End If

        mIsAdding = False

        Return True

LErrHandler:
        Select Case ErrHandler(mSAFType & "(Cached) -> CancelUpdate()")
            Case ErrorResumeEnum.sResume
                Resume
            Case ErrorResumeEnum.sResumeNext
                Resume Next
                Exit Function
        End Select
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete

        On Error GoTo LErrHandler

        ' Only marks the row; the parent row is deleted by the private Update during UpdateBatch.
        ' The position then moves on, to EOF from the last row, and with mIndex -1 the indexing
        ' fails and the error is re-raised.
        mRec(mIndex).IsDeleted = True

        ISAFObject_NextRec()

        Return True

LErrHandler:
        Select Case ErrHandler(mSAFType & "(Cached) -> Delete()")
            Case ErrorResumeEnum.sResume
                Resume
            Case ErrorResumeEnum.sResumeNext
                Resume Next
                Exit Function
        End Select
    End Function

    Private Function ISAFObject_Move(pOff As Integer, Optional pStart As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move

        On Error GoTo LErrHandler

        ' Offsets count visible rows from the current row, or from the row with bookmark pStart.
        ' An empty cache returns False; otherwise the result is True, with BOF or EOF set when the
        ' move runs off either end.
        If mIsBOF AndAlso mIsEOF Then
            Exit Function
        End If

        If IsNothing(pStart) Then
            ' From EOF the last row itself counts as one step back, and from BOF the first row
            ' counts as one step forward. Example: at EOF, Move(-1) lands on the last row; at BOF,
            ' Move(2) lands on the second row.
            If mIsEOF Then
                If pOff < 0 Then
                    pOff = pOff + 1
                End If
                ISAFObject_LastRec()
            End If
            If mIsBOF Then
                If pOff > 0 Then
                    pOff = pOff - 1
                End If
                ISAFObject_FirstRec()
            End If
        Else
            Bookmark = pStart
        End If

        mIsBOF = False
        mIsEOF = False

        ' Filtered moves walk slot by slot, counting only visible rows. Example: with visible
        ' slots 0, 2 and 4 and the position at slot 0, Move(2) reaches slot 4. Running off the end
        ' sets EOF on the last slot, or BOF on slot 0.
        If mIsFiltered Then
            If pOff > 0 Then
                For mIndex = mIndex + 1 To UBound(mRec)
                    If Not mRec(mIndex).IsFilteredOut Then
                        pOff = pOff - 1
                    End If
                    If pOff = 0 Then
                        Exit For
                    End If
                Next
                If mIndex > UBound(mRec) Then
                    mIndex = UBound(mRec)
                    mIsEOF = True
                End If
            ElseIf pOff < 0 Then
                For mIndex = mIndex - 1 To 0 Step -1
                    If Not mRec(mIndex).IsFilteredOut Then
                        pOff = pOff + 1
                    End If
                    If pOff = 0 Then
                        Exit For
                    End If
                Next
                If mIndex < 0 Then
                    mIndex = 0
                    mIsBOF = True
                End If
            End If
        Else
            ' Unfiltered, an out-of-range target sets BOF or EOF and keeps mIndex on the current
            ' slot.
            If mIndex + pOff < 0 Then
                mIsBOF = True
            ElseIf mIndex + pOff > UBound(mRec) Then
                mIsEOF = True
            Else
                mIndex = mIndex + pOff
            End If
        End If

        Return True

LErrHandler:
        Select Case ErrHandler(mSAFType & "(Cached) -> Move(" & pOff & "," & CStr(pStart) & ")")
            Case ErrorResumeEnum.sResume
                Resume
            Case ErrorResumeEnum.sResumeNext
                Resume Next
                Exit Function
        End Select
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec

        On Error GoTo LErrHandler

        ' Does nothing on an empty cache. With a filter it takes the first visible row; if none is
        ' visible, both flags are set and the cache reads as empty.
        If Not mIsBOF OrElse Not mIsEOF Then
            mIsBOF = False
            mIsEOF = False
            mIndex = 0
            If mIsFiltered Then
                For mIndex = 0 To UBound(mRec)
                    If Not mRec(mIndex).IsFilteredOut Then
                        Exit For
                    End If
                Next
                If mIndex > UBound(mRec) Then
                    mIndex = UBound(mRec)
                    mIsBOF = True
                    mIsEOF = True
                End If
            End If
        End If

        Return True

LErrHandler:
        Select Case ErrHandler(mSAFType & "(Cached) -> FirstRec()")
            Case ErrorResumeEnum.sResume
                Resume
            Case ErrorResumeEnum.sResumeNext
                Resume Next
                Exit Function
        End Select
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec

        On Error GoTo LErrHandler

        ' Does nothing on an empty cache. With a filter it takes the last visible row; if none is
        ' visible, both flags are set, with mIndex 0.
        If Not mIsBOF OrElse Not mIsEOF Then
            mIsBOF = False
            mIsEOF = False
            mIndex = UBound(mRec)
            If mIsFiltered Then
                For mIndex = mIndex To 0 Step -1
                    If Not mRec(mIndex).IsFilteredOut Then
                        Exit For
                    End If
                Next
                If mIndex < 0 Then
                    mIndex = 0
                    mIsBOF = True
                    mIsEOF = True
                End If
            End If
        End If

        Return True

LErrHandler:
        Select Case ErrHandler(mSAFType & "(Cached) -> LastRec()")
            Case ErrorResumeEnum.sResume
                Resume
            Case ErrorResumeEnum.sResumeNext
                Resume Next
                Exit Function
        End Select
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec

        On Error GoTo LErrHandler

        ' From EOF it goes to the last visible row, not one before it, and at BOF nothing changes.
        ' Stepping back from the first row sets BOF, with mIndex on slot 0.
        If Not mIsBOF Then
            If mIsEOF Then
                ISAFObject_LastRec()
            Else
                If mIsFiltered Then
                    For mIndex = mIndex - 1 To 0 Step -1
                        If Not mRec(mIndex).IsFilteredOut Then
                            Exit For
                        End If
                    Next
                    If mIndex < 0 Then
                        mIndex = 0
                        mIsBOF = True
                    End If
                Else
                    If mIndex > 0 Then
                        mIndex = mIndex - 1
                    Else
                        mIsBOF = True
                    End If
                End If
            End If
        End If

        Return True

LErrHandler:
        Select Case ErrHandler(mSAFType & "(Cached) -> PrevRec()")
            Case ErrorResumeEnum.sResume
                Resume
            Case ErrorResumeEnum.sResumeNext
                Resume Next
                Exit Function
        End Select
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec

        On Error GoTo LErrHandler

        ' From BOF it goes to the first visible row, and at EOF nothing changes. Stepping past the
        ' last visible row sets EOF, with mIndex on the last slot.
        If Not mIsEOF Then
            If mIsBOF Then
                ISAFObject_FirstRec()
            Else
                If mIsFiltered Then
                    For mIndex = mIndex + 1 To UBound(mRec)
                        If Not mRec(mIndex).IsFilteredOut Then
                            Exit For
                        End If
                    Next
                    If mIndex > UBound(mRec) Then
                        mIndex = UBound(mRec)
                        mIsEOF = True
                    End If
                Else
                    If mIndex < UBound(mRec) Then
                        mIndex = mIndex + 1
                    Else
                        mIsEOF = True
                    End If
                End If
            End If
        End If

        Return True

LErrHandler:
        Select Case ErrHandler(mSAFType & "(Cached) -> NextRec()")
            Case ErrorResumeEnum.sResume
                Resume
            Case ErrorResumeEnum.sResumeNext
                Resume Next
                Exit Function
        End Select
    End Function

    Private Function ISAFObject_Find(pFind As String, Optional pDirection As Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum = SAFFindDirectionEnum.sSAFFindFirst) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find

        On Error GoTo LErrHandler

        Dim lEval As CacheEvaluator

        ' An empty criterion just returns to the first row and counts as found.
        If Len(pFind) = 0 Then
            ISAFObject_FirstRec()
        Else
            ' A leading CStr( wrapper is removed together with the first closing bracket. Example:
            ' "CStr(CODE)='A1'" becomes "CODE='A1'".
            If Left(pFind, 5) = "CStr(" Then
                pFind = Mid(Replace(pFind, ")", "", 1, 1), 6)
            End If

            lEval = New CacheEvaluator
            lEval.handleCast = True

            If lEval.ParseExpression(pFind, True, True) = 0 Then

                ' Next and Prev step once before testing, so the current row is not matched again;
                ' First and Last start from the ends.
                Select Case pDirection
                    Case SAFFindDirectionEnum.sSAFFindFirst
                        ISAFObject_FirstRec()
                    Case SAFFindDirectionEnum.sSAFFindLast
                        ISAFObject_LastRec()
                    Case SAFFindDirectionEnum.sSAFFindNext
                        ISAFObject_NextRec()
                    Case SAFFindDirectionEnum.sSAFFindPrev
                        ISAFObject_PrevRec()
                End Select

                ' Rows are tested through the default property in navigation order, so
                ' filtered-out rows are never tested.
                If pDirection = SAFFindDirectionEnum.sSAFFindFirst OrElse pDirection = SAFFindDirectionEnum.sSAFFindNext Then
                    Do While Not EOF
                        If lEval.DoEvaluate(Me) Then
                            Exit Do
                        End If
                        ISAFObject_NextRec()
                    Loop
                Else
                    Do While Not BOF
                        If lEval.DoEvaluate(Me) Then
                            Exit Do
                        End If
                        ISAFObject_PrevRec()
                    Loop
                End If

            Else
                ' A parse failure is raised directly to the caller with the evaluator's message.
                On Error GoTo 0
                Err.Raise(-2147220886, , "Error evaluating """ & pFind & """: " & lEval.ErrMsg)
            End If

            lEval = Nothing

            ' No match moves to the first row and returns False, so the earlier position is lost.
            If BOF OrElse EOF Then
                ISAFObject_FirstRec()
                Return False
            End If
        End If

        Return True

LErrHandler:
        Select Case ErrHandler(mSAFType & "(Cached) -> Find(" & pFind & "," & CStr(pDirection) & ")")
            Case ErrorResumeEnum.sResume
                Resume
            Case ErrorResumeEnum.sResumeNext
                Resume Next
                Exit Function
        End Select
    End Function

    Private Function ISAFObject_Requery(Optional pMemberQuery As Boolean = True, Optional pDeep As Boolean = False, Optional pLocalQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery

        Dim i As Integer
        Dim lField As ISAFField
        Dim lLinkOb As Mellaria.SAF.SAFTypeLibNET.ISAFObject
        Dim lSame As Boolean
        Dim lStr As String = ""

        On Error GoTo LErrHandler

        ' A local requery reloads the cache by assigning the current parent again, which discards
        ' cached values and unsent edits; read-only caches skip it.
        If pLocalQuery Then
            If Not mReadOnly Then
                Parent = mParent
            End If
        End If

        If pMemberQuery AndAlso Not mIsEmpty Then

            ' The member requery clears the current row's derived values so they are fetched
            ' again: '@' names containing "#", dotted names, and "SAFFile." names only when
            ' IDSAFFile is nonzero.
            For i = 1 To UBound(mFieldMap)
                If AscW(mFieldMap(i)) = 64 Then
                    If InStr(1, mFieldMap(i), "#") > 0 Then
                        WriteField(mFieldMap(i)) = Nothing
                    End If
                ElseIf InStr(1, mFieldMap(i), ".") > 0 Then
                    If InStr(mFieldMap(i), "SAFFile.") > 0 Then
                        If mFields.Exists("IDSAFFile") AndAlso CLng(Me("IDSAFFile")) <> 0 Then
                            WriteField(mFieldMap(i)) = Nothing
                        End If
                    Else
                        WriteField(mFieldMap(i)) = Nothing
                    End If
                End If
            Next

            ' Chapter fields whose definitions hold a link object are requeried with pDeep as
            ' their own member and deep flags. So Requery(True, False, False) clears this row, but
            ' the links only reload where their key changed.
            If Not mFields Is Nothing Then
                For Each lField In mFields
                    With lField
                        If .FType = SAFDataType.sADODB_Chapter AndAlso Not .ISAFObject Is Nothing Then
                            lLinkOb = .ISAFObject
                            ' Off a row, the link key is reset to "" or "0" and the link reloaded.
                            If mIsBOF OrElse mIsEOF Then
                                lLinkOb.LinkProperty.Value = If(.LinkProperty.FType = SAFDataType.sADODB_String, "", "0")
                                lLinkOb.Requery(pDeep, pDeep, True)
                            Else
                                ' On a row, the key from GetPropertyValue is compared with the
                                ' link's; a change is written to the link and triggers a local
                                ' requery. With ForceLinkRequery the link always reloads, with its
                                ' key left as it was.
                                If mForceLinkRequery Then
                                    lSame = False
                                Else
                                    lSame = True
                                    lStr = GetPropertyValue(.LinkProperty)
                                    If lLinkOb.LinkProperty.Value <> lStr Then
                                        lSame = False
                                    End If
                                    If Not lSame Then
                                        lLinkOb.LinkProperty.Value = If(lStr = "", If(.LinkProperty.FType = SAFDataType.sADODB_String, "", "0"), lStr)
                                    End If
                                End If
                                If lSame Then
                                    lLinkOb.Requery(pDeep, pDeep, False)
                                Else
                                    lLinkOb.Requery(pDeep, pDeep, True)
                                End If
                            End If
                        End If
                    End With
                Next
            End If

        End If

        lLinkOb = Nothing
        lField = Nothing

        Return True

LErrHandler:
        Select Case ErrHandler(mSAFType & "(Cached) -> Requery(" & pMemberQuery & "," & pDeep & "," & pLocalQuery & ")")
            Case ErrorResumeEnum.sResume
                Resume
            Case ErrorResumeEnum.sResumeNext
                Resume Next
                Exit Function
        End Select
    End Function

    ''' <summary>
    ''' Handles a few cache-level requests itself and forwards the rest to the parent.
    ''' </summary>
    Private Function ISAFObject_Execute(pName As String, Optional ByRef pParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute

        Dim i As Integer
        Dim lNew As Integer
        Dim lField As ISAFField
        Dim lOrig As Integer
        Dim lValue As Object
        Dim lCount As Integer
        Dim lFound As Boolean
        Dim lAllValid As Boolean
        Dim lNewRec() As CacheRec

        ' While a request is being forwarded, a nested Execute on this object is not forwarded
        ' again; it returns Nothing unless it is LinkedFieldType and this object has fields.
        Static sInExecute As Boolean

        ISAFObject_Execute = Nothing

        On Error GoTo LErrHandler

        Select Case pName
            ' Counts rows that are neither deleted nor filtered out; an empty cache gives 0.
            Case "ActualRowCount"
                lCount = 0
                If Not mIsBOF OrElse Not mIsEOF Then
                    For i = 0 To UBound(mRec)
                        If Not mRec(i).IsDeleted AndAlso Not mRec(i).IsFilteredOut Then
                            lCount = lCount + 1
                        End If
                    Next
                End If
                Return lCount

            Case "RemoveAddedDeletedRows"
                lFound = False
                ReDim lNewRec(0)
                ReDim lNewRec(0).Fields(0)
                ReDim lNewRec(0).Updated(0)
                If Not mIsBOF OrElse Not mIsEOF Then
                    For i = 0 To UBound(mRec)
                        ' Drops rows that are both added and deleted and keeps the rest in their
                        ' current order; Index values are not renumbered. Example: a loaded row,
                        ' an added-then-cancelled row and a deleted loaded row leave two rows.
                        If Not mRec(i).IsDeleted OrElse Not mRec(i).IsAdded Then
                            If lFound Then
                                ReDim Preserve lNewRec(UBound(lNewRec) + 1)
                            End If
                            lNewRec(UBound(lNewRec)) = mRec(i)
                            lFound = True
                        End If
                    Next
                    mRec = lNewRec
                    ' With nothing left the cache returns to the empty state; otherwise the
                    ' position moves to slot 0, with the flags unchanged.
                    If Not lFound Then
                        mIsFiltered = False
                        mIsEmpty = True
                        mIsBOF = True
                        mIsEOF = True
                        mIndex = -1
                    Else
                        mIndex = 0
                    End If
                End If

            ' Writes every row's pending state back to the parent through Update and returns to
            ' the current row. The result is True when every row is valid afterwards.
            Case "UpdateBatch"
                lOrig = mIndex
                lAllValid = True
                If Not mIsEmpty Then
                    ' mIndex is the loop counter, so the private Update works on each row in turn,
                    ' hidden and deleted rows included. Every row is attempted even after one
                    ' fails, and an empty cache returns True.
                    For mIndex = 0 To UBound(mRec)
                        If Not Update() Then lAllValid = False
                    Next
                End If
                mIndex = lOrig
                Return lAllValid

            ' Copies the current row into a new added row and leaves the new row current and
            ' flagged updated. ID, DXCODE, SAFINDEX, SORT, SORTNO and CODE are not copied, with
            ' names compared ignoring case, so the new row keeps any SortNo AddNew gave it. A
            ' parent is needed for its field list.
            Case "CloneRow"
                If Not BOF AndAlso Not EOF Then
                    lOrig = mIndex
                    ISAFObject_AddNew()
                    lNew = mIndex
                    For Each lField In mParent.Fields
                        If lField.FType < SAFDataType.sADODB_Chapter AndAlso lField.Name <> "ID" AndAlso lField.Name <> "DXCODE" AndAlso
                        lField.Name <> "SAFINDEX" AndAlso lField.Name <> "SORT" AndAlso lField.Name <> "SORTNO" AndAlso lField.Name <> "CODE" Then
                            mIndex = lOrig
                            lValue = Me(lField.Name)
                            mIndex = lNew
                            Field(lField.Name) = lValue
                        End If
                    Next
                    ' Then every cached non-object value of the original row is copied as well,
                    ' with the same names excluded, including derived '@' and dotted values.
                    For i = 1 To UBound(mFieldMap)
                        mIndex = lOrig
                        lValue = Field(mFieldMap(i))
                        If (Not IsReference(lValue) OrElse TypeOf lValue Is String OrElse TypeOf lValue Is Array) AndAlso
                        StrComp(mFieldMap(i), "ID") <> 0 AndAlso StrComp(mFieldMap(i), "CODE") <> 0 AndAlso
                        StrComp(mFieldMap(i), "DXCODE") <> 0 AndAlso StrComp(mFieldMap(i), "SAFINDEX") <> 0 AndAlso
                        StrComp(mFieldMap(i), "SORT") <> 0 AndAlso StrComp(mFieldMap(i), "SORTNO") <> 0 Then
                            mIndex = lNew
                            Field(mFieldMap(i)) = lValue
                        End If
                    Next
                    mIndex = lNew
                    ISAFObject_Update()
                End If

            ' A forwarded request gets a new params object when none is passed, with pID stored
            ' under "ID" when it is nonzero; pParams is ByRef, so the caller receives that object.
            ' Without a parent, only LinkedFieldType is answered, from this object's fields.
            Case Else
                If Not mParent Is Nothing AndAlso Not sInExecute Then
                    sInExecute = True
                    If pParams Is Nothing Then
                        pParams = mSAFConnect.Parent.newISAFParams
                        If pID <> 0 Then
                            ParamsValue(pParams, "ID", "1") = pID
                        End If
                    End If
                    ISAFObject_Execute = mParent.Execute(pName, pParams)
                ElseIf pName = "LinkedFieldType" Then
                    If Not mFields Is Nothing Then
                        ISAFObject_Execute = mFields(ParamsValue(pParams, "Field")).FType
                    End If
                End If
        End Select

        sInExecute = False

        Exit Function

LErrHandler:
        sInExecute = False
        Select Case ErrHandler(mSAFType & "(Cached) -> Execute(" & pName & ")")
            Case ErrorResumeEnum.sResume
                Resume
            Case ErrorResumeEnum.sResumeNext
                Resume Next
                Exit Function
        End Select
    End Function

    Private Function ISAFObject_ChangeStructure(pFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
        ' Structure changes are accepted and ignored.
        Return True
    End Function

    'SECTION :  Helpers
    '================================================================================

    Private Function GetPropertyValue(pProp As Mellaria.SAF.SAFTypeLibNET.ISAFProperty) As String
        ' For a chapter-typed property, Value names a field of this row whose current value is the
        ' key: names ending in ".ID" are read from the row cache only, others through the default
        ' property. Off a row or on DBNull the result is Nothing, which the callers' = "" tests
        ' treat as empty; other properties return Value itself.
        If pProp.FType = SAFDataType.sADODB_Chapter Then
            If mIsBOF OrElse mIsEOF Then
                Return Nothing
            End If
            Dim lVal As Object
            If Right(pProp.Value, 3) = ".ID" Then
                lVal = Field(pProp.Value)
            Else
                lVal = Me(pProp.Value)
            End If
            If IsDBNull(lVal) Then
                Return Nothing
            End If
            Return CStr(lVal)
        End If
        Return pProp.Value
    End Function

    Private Function CreateSAFObject(pObjType As String) As Mellaria.SAF.SAFTypeLibNET.ISAFObject
        Dim lType As String = ""
        ' The marker "Field->REFTYPE" takes the object type from this row's REFTYPE column; off a
        ' row, a plain ISAFObject is made.
        If pObjType = "Field->REFTYPE" Then
            If mIsBOF OrElse mIsEOF Then
                Return mSAFConnect.Parent.NewObject("ISAFObject")
            End If
            lType = Me("REFTYPE")
            Return mSAFConnect.Parent.NewObject(lType)
        End If
        Return mSAFConnect.Parent.NewObject(pObjType)
    End Function

    ''' <summary>
    ''' Two bookmarks are equal when both are empty (Nothing, DBNull or empty text), and unequal
    ''' when only one is. Two byte arrays are compared on their first four bytes only; anything else
    ''' is compared as text, ignoring case under Option Compare Text.
    ''' </summary>
    Private Function CompareBKM(ByRef B1 As Object, ByRef B2 As Object) As Boolean
        Dim lEmpty1 As Boolean
        Dim lEmpty2 As Boolean
        Dim lType1 As String = ""
        Dim lType2 As String = ""

        lType1 = TypeName(B1)
        lType2 = TypeName(B2)

        If IsNothing(B1) OrElse IsDBNull(B1) Then
            lEmpty1 = True
        End If
        If Not lEmpty1 AndAlso StrComp(lType1, "String") = 0 Then
            lEmpty1 = (Len(B1) = 0)
        End If

        If IsNothing(B2) OrElse IsDBNull(B2) Then
            lEmpty2 = True
        End If
        If Not lEmpty2 AndAlso StrComp(lType2, "String") = 0 Then
            lEmpty2 = (Len(B2) = 0)
        End If

        If lEmpty1 OrElse lEmpty2 Then
            Return lEmpty1 And lEmpty2
        End If

        If StrComp(lType1, lType2) = 0 AndAlso StrComp(lType1, "Byte()") = 0 Then
            If CType(B1, Byte())(0) = CType(B2, Byte())(0) AndAlso CType(B1, Byte())(1) = CType(B2, Byte())(1) AndAlso
            CType(B1, Byte())(2) = CType(B2, Byte())(2) AndAlso CType(B1, Byte())(3) = CType(B2, Byte())(3) Then
                Return True
            End If
        Else
            Return StrComp(CStr(B1), CStr(B2)) = 0
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns the slot for a name, upper-cased and trimmed, searching from 1, and appends an
    ''' unknown name. Example: with ID and NAME in slots 1 and 2, FieldIndex(" code ") adds "CODE"
    ''' and returns 3.
    ''' </summary>
    Private Function FieldIndex(pIndex As String) As Integer
        Dim i As Integer

        pIndex = UCase(Trim(pIndex))

        For i = 1 To UBound(mFieldMap)
            If StrComp(mFieldMap(i), pIndex) = 0 Then
                Return i
            End If
        Next

        ReDim Preserve mFieldMap(i)
        mFieldMap(i) = pIndex

        Return i
    End Function

    ''' <summary>
    ''' Moves the parent to the current row by ID or by bookmark; a row with ID 0, or with no
    ''' bookmark, leaves the parent where it is.
    ''' </summary>
    Private Sub SyncRow()
        With mRec(mIndex)
            If mUseID Then
                If .ID <> 0 Then
                    mParent.Find("ID=" & .ID)
                End If
            ElseIf Not IsNothing(.Bookmark) Then
                mParent.Bookmark = .Bookmark
            End If
        End With
    End Sub

    Private Function Update() As Boolean

        Dim i As Integer
        Dim lID As Integer
        Dim lParam As Mellaria.SAF.SAFParamsTypeLib.ISAFParams

        With mRec(mIndex)

            ' And binds tighter than OrElse, so read-only caches, rows added then deleted, and
            ' deleted rows under SoftWrite all succeed without touching the parent.
            If mReadOnly OrElse .IsDeleted AndAlso (.IsAdded OrElse mSoftWrite) Then
                .IsValid = True
                Return True
            End If

            If .IsDeleted AndAlso Not .IsAdded Then

                ' A row whose ID is no longer in the parent counts as already deleted.
                If mUseID Then
                    If Not mParent.Find("ID=" & .ID) Then
                        Return True
                    End If
                Else
                    ' If the bookmark cannot be set, or the parent reports another bookmark, the
                    ' row is deleted by SQL on the cached "@@ID" instead, with the type name as
                    ' table name.
                    On Error Resume Next
                    mParent.Bookmark = .Bookmark
                    If Err.Number <> 0 OrElse CInt(mParent.Bookmark) <> CInt(.Bookmark) Then
                        mSAFConnect.ExecuteSQL("DELETE FROM " & mSAFType & " WHERE ID = " & CLng(Field("@@ID")), SQLExecuteEnum.sSQLExecuteNoRecords)
                        Return True
                    End If
                    On Error GoTo 0
                End If

                ' The ID before Delete is compared with the parent's row afterwards. A parent that
                ' is off its rows or on another ID means the delete went through; a parent still
                ' on the same ID leaves its IsValid as the result.
                If Not mParent.EOF AndAlso Not mParent.BOF Then
                    lID = mParent.Field("ID")
                End If

                mParent.Delete()

                If mParent.EOF OrElse mParent.BOF Then
                    .IsValid = True
                ElseIf lID <> CInt(mParent.Field("ID")) Then
                    .IsValid = True
                Else
                    .IsValid = mParent.IsValid
                End If

                lID = 0

            ElseIf .IsAdded AndAlso Not .IsDeleted Then

                ' An added row that never had a value cached has no slots beyond 0 and fails.
                If UBound(.Fields) = 0 Then
                    .IsValid = False
                    Return False
                End If

                mParent.AddNew()

                ' Every cached plain value, read or written, is copied; '@', dotted, object, ID
                ' and IDREF slots are not.
                For i = 1 To UBound(.Fields)
                    If Not IsNothing(.Fields(i)) Then
                        If AscW(mFieldMap(i)) = 64 Then
                        ElseIf InStr(1, mFieldMap(i), ".") > 0 Then
                        ElseIf (Not IsReference(.Fields(i)) OrElse TypeOf .Fields(i) Is String OrElse TypeOf .Fields(i) Is Array) AndAlso
                        StrComp(mFieldMap(i), "ID") <> 0 AndAlso StrComp(mFieldMap(i), "IDREF") <> 0 Then
                            mParent.Field(mFieldMap(i)) = .Fields(i)
                        End If
                    End If
                Next

                ' Dotted values that were written are sent through the parent's WriteField
                ' request, after the plain columns.
                For i = 1 To UBound(.Fields)
                    If Not IsNothing(.Fields(i)) Then
                        If InStr(1, mFieldMap(i), ".") > 0 And .Updated(i) Then
                            lParam = mSAFConnect.Parent.newISAFParams
                            ParamsValue(lParam, "Field") = mFieldMap(i)
                            ParamsValue(lParam, "Value") = .Fields(i)
                            mParent.Execute("WriteField", lParam)
                        End If
                    End If
                Next

                mParent.Update()

                ' The parent's new ID and bookmark are kept so that later reads and deletes find
                ' the row.
                Field("@@ID") = mParent.Field("ID")
                .Bookmark = mParent.Bookmark
                .IsValid = mParent.IsValid

            ElseIf .IsUpdated Then

                ' Under UseIDSort, rows with ID 0 are found by the cached "@@ID"; a row that
                ' cannot be found fails.
                If mUseID Then
                    If .ID = 0 Then
                        If Not mParent.Find("ID=" & CStr(Field("@@ID"))) Then
                            .IsValid = False
                            Return False
                        End If
                    Else
                        If Not mParent.Find("ID=" & .ID) Then
                            .IsValid = False
                            Return False
                        End If
                    End If
                Else
                    mParent.Bookmark = .Bookmark
                End If

                For i = 1 To UBound(.Fields)
                    If Not IsNothing(.Fields(i)) Then
                        If AscW(mFieldMap(i)) = 64 Then
                        ElseIf InStr(1, mFieldMap(i), ".") > 0 Then
                        ElseIf (Not IsReference(.Fields(i)) OrElse TypeOf .Fields(i) Is String OrElse TypeOf .Fields(i) Is Array) AndAlso
                        StrComp(mFieldMap(i), "ID") <> 0 AndAlso StrComp(mFieldMap(i), "IDREF") <> 0 Then
                            mParent.Field(mFieldMap(i)) = .Fields(i)
                        End If
                    End If
                Next

                For i = 1 To UBound(.Fields)
                    If Not IsNothing(.Fields(i)) Then
                        If InStr(1, mFieldMap(i), ".") > 0 And .Updated(i) Then
                            lParam = mSAFConnect.Parent.newISAFParams
                            ParamsValue(lParam, "Field") = mFieldMap(i)
                            ParamsValue(lParam, "Value") = .Fields(i)
                            mParent.Execute("WriteField", lParam)
                        End If
                    End If
                Next

                mParent.Update()

                Field("@@ID") = mParent.Field("ID")
                .IsValid = mParent.IsValid

            Else

                ' Unchanged rows are valid as they are; only the cached "@@ID" is refreshed.
                .IsValid = True
                If mUseID Then
                    If Not mParent.Find("ID=" & .ID) Then
                        Return True
                    End If
                Else
                    mParent.Bookmark = .Bookmark
                End If

                Field("@@ID") = mParent.Field("ID")

            End If

            If Not .IsValid Then
                mErrorDescription = mParent.Attributes(ISAFObjectAttributeEnum.ErrorDescription)
            End If

            Return .IsValid

        End With

    End Function

    ''' <summary>
    ''' Compares two rows' sort keys term by term and returns -1 when pFirst sorts first, 1 when
    ''' pSecond does, and 0 when all terms are equal. Dates compare as dates and numeric types as
    ''' Decimal; other types, and keys that fail to convert, compare as text, ignoring case.
    ''' </summary>
    Private Function KeyComp(pFirst As Integer, pSecond As Integer) As Integer

        Dim i As Integer

        For i = 0 To UBound(mOrderDesc)
            Dim lRes As Integer = 0
            Dim lVal1 As Object
            Dim lVal2 As Object

            lVal1 = mRec(pFirst).OrderMap(i)
            lVal2 = mRec(pSecond).OrderMap(i)

            On Error GoTo LStrComp

            Select Case mOrderTypes(i)
                Case SAFDataType.sADODB_Date, SAFDataType.sADODB_DateTime, SAFDataType.sADODB_Time
                    If CDate(lVal1) < CDate(lVal2) Then
                        lRes = 1
                    ElseIf CDate(lVal1) > CDate(lVal2) Then
                        lRes = -1
                    End If
                    GoTo LCompared
                Case SAFDataType.sADODB_Boolean To SAFDataType.sADODB_Double, SAFDataType.sADODB_Currency,
                    SAFDataType.sADODB_Decimal To SAFDataType.sADODB_UnsignedInt
                    If CDec(lVal1) < CDec(lVal2) Then
                        lRes = 1
                    ElseIf CDec(lVal1) > CDec(lVal2) Then
                        lRes = -1
                    End If
                    GoTo LCompared
            End Select

LStrComp:
            If CStr(lVal1) < CStr(lVal2) Then
                lRes = 1
            ElseIf CStr(lVal1) > CStr(lVal2) Then
                lRes = -1
            End If

LCompared:
            On Error GoTo 0

            ' Example: a descending NAME term with "b" and "a" gives lRes -1, which is returned as
            ' -1, so "b" sorts first.
            If lRes = 1 Then
                If mOrderDesc(i) Then
                    Return 1
                End If
                Return -1
            ElseIf lRes = -1 Then
                If mOrderDesc(i) Then
                    Return -1
                End If
                Return 1
            End If
        Next

        Return 0

    End Function

    ''' <summary>
    ''' Iterative quicksort of all of mRec by KeyComp. The middle row is swapped to the front as
    ''' pivot, the rows are partitioned around it, and the pivot lands at j. The larger part is
    ''' pushed on the 65-entry stacks and the smaller part is sorted next, which keeps the stack
    ''' depth within the base-2 logarithm of the row count. Rows with equal keys can change order.
    ''' </summary>
    Private Sub QSort()
        Dim i As Integer
        Dim j As Integer
        Dim lStackLo(64) As Integer
        Dim lLo As Integer
        Dim lPivot As Integer
        Dim lMid As Integer
        Dim lSP As Integer
        Dim lTmp As CacheRec
        Dim lStackHi(64) As Integer

        lStackLo(0) = 0
        lStackHi(0) = UBound(mRec)

        lSP = 0
        Do While lSP >= 0
            lLo = lStackLo(lSP)
            Dim lHi As Integer = lStackHi(lSP)

            Do While lLo < lHi
                lMid = lLo + (lHi - lLo) \ 2

                lTmp = mRec(lLo)
                mRec(lLo) = mRec(lMid)
                mRec(lMid) = lTmp

                i = lLo + 1
                j = lHi

                Do
                    ' i advances over rows that sort before the pivot and j retreats over rows
                    ' that sort after it; an out-of-place pair is swapped.
                    Do While i < j AndAlso KeyComp(lLo, i) > 0
                        i = i + 1
                    Loop
                    Do While j >= i AndAlso KeyComp(j, lLo) > 0
                        j = j - 1
                    Loop
                    If i >= j Then Exit Do

                    lTmp = mRec(i)
                    mRec(i) = mRec(j)
                    mRec(j) = lTmp
                    j = j - 1
                    i = i + 1
                Loop

                lTmp = mRec(lLo)
                mRec(lLo) = mRec(j)
                mRec(j) = lTmp

                lPivot = j

                ' The larger side is pushed and the smaller side is continued.
                If lPivot - lLo <= lHi - lPivot Then
                    If lPivot + 1 < lHi Then
                        lStackLo(lSP) = lPivot + 1
                        lStackHi(lSP) = lHi
                        lSP = lSP + 1
                    End If
                    lHi = lPivot - 1
                Else
                    If lPivot - 1 > lLo Then
                        lStackLo(lSP) = lLo
                        lStackHi(lSP) = lPivot - 1
                        lSP = lSP + 1
                    End If
                    lLo = lPivot + 1
                End If
            Loop

            lSP = lSP - 1
        Loop
    End Sub

    ''' <summary>
    ''' Re-raises the current error with "[context] " prepended to its description. Because it is
    ''' called from a routine's error handler, the error leaves that routine for its caller.
    ''' Example: a failing Move(2) on type T reports "[T(Cached) -&gt; Move(2,)] " followed by the
    ''' original text.
    ''' </summary>
    Private Function ErrHandler(Optional pErrInfo As String = "") As ErrorResumeEnum
        Dim lDescription As String = ""
        Dim lNumber As Integer = Err.Number

        lDescription = Err.Description

        If Len(pErrInfo) > 0 Then
            lDescription = "[" & pErrInfo & "] " & lDescription
        End If

        Err.Raise(lNumber, , lDescription)

        ErrHandler = ErrorResumeEnum.sResumeNext
    End Function

End Class
