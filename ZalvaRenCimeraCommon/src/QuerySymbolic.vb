' QuerySymbolic describes one named, typed symbolic with a user prompt, an item type spec and an
' optional where condition. It round-trips through a positional SerializedObject and through a
' named-element XML node, and each form's constructor must read fields in the order its writer
' emits them. For select types it builds a CQL FIND statement from the item type spec, where a
' trailing ":V" asks for versions. QuerySymbolicCollection keys symbolics by Name, compares two
' collections for changes, and builds audit FieldAction lists for create, delete and update by
' delegating to each member.
Imports System.Xml
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class QuerySymbolic
    Implements ICimeraSerializableXML

    ''' <summary>
    ''' These names are checked case-insensitively by IsReservedSymbolicName.
    ''' </summary>
    Public Const BUILTIN_MYNAME As String = "MYNAME"
    Public Const BUILTIN_MYUSERID As String = "MYUSERID"
    Public Const BUILTIN_HOMEGROUP As String = "HOMEGROUP"
    ''' <summary>
    ''' Suffix on ItemTypeSpec that marks a version selection; GetItemTypeId strips it and
    ''' IsSelectVersion tests for it.
    ''' </summary>
    Public Const VERSIONSUFFIX As String = ":V"

    ''' <summary>
    ''' Both serializers persist the enum as its integer value, so reordering or inserting members
    ''' changes the meaning of stored data.
    ''' </summary>
    Public Enum SymbolicType
        <Description("Select Item")> SelectItem
        <Description("Select Multiple Items")> SelectMultipleItems
        <Description("String")> [String]
        <Description("Integer")> [Integer]
        <Description("Floating point number")> [Float]
        <Description("Date")> [Date]
        <Description("Date and Time")> [DateTime]
        <Description("Cimera Group")> [Group]
        <Description("Cimera User")> [User]
    End Enum

    Public Name As String
    Public Type As SymbolicType
    Public UserPrompt As String
    ''' <summary>
    ''' May end in VERSIONSUFFIX, which is kept here and removed only by GetItemTypeId.
    ''' </summary>
    Public ItemTypeSpec As String
    Public WhereCondition As String
    Public IsContextMenuEnabled As Boolean

    ''' <summary>
    ''' Stores the arguments as given with no checks; a Nothing ItemTypeSpec makes GetItemTypeId,
    ''' IsSelectVersion and GetItemSelectCql throw.
    ''' </summary>
    Public Sub New(rstrName As String, reType As SymbolicType, rstrUserPrompt As String, rstrItemTypeSpec As String, rstrWhereCondition As String, rblnContextMenuEnabled As Boolean)
        Me.Name = rstrName
        Me.Type = reType
        Me.UserPrompt = rstrUserPrompt
        Me.ItemTypeSpec = rstrItemTypeSpec
        Me.WhereCondition = rstrWhereCondition
        Me.IsContextMenuEnabled = rblnContextMenuEnabled
    End Sub

    ''' <summary>
    ''' Copies by serializing and reading back through the positional constructor, so the copy stays
    ''' correct only while SerializeObject and that constructor agree on field order.
    ''' </summary>
    Public Function Clone() As QuerySymbolic
        Return New QuerySymbolic(Me.SerializeObject)
    End Function

    ''' <summary>
    ''' Reads positions 0 to 5 in the order SerializeObject writes them; Type arrives as integer
    ''' text, e.g. "4" becomes Float, and non-numeric text makes CInt throw.
    ''' </summary>
    Public Sub New(rzSO As SerializedObject)
        Me.Name = rzSO.GetString(0)
        Me.Type = CType(CInt(rzSO.GetString(1)), SymbolicType)
        Me.UserPrompt = rzSO.GetString(2)
        Me.ItemTypeSpec = rzSO.GetString(3)
        Me.WhereCondition = rzSO.GetString(4)
        Me.IsContextMenuEnabled = rzSO.GetBool(5)
    End Sub

    ''' <summary>
    ''' The enum is written as integer text and the Boolean as CStr text such as "True", which the
    ''' positional constructor reads back with GetBool.
    ''' </summary>
    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Return New SerializedObject(Me.GetType.Name, Nothing,
                                     Me.Name,
                                     CStr(CInt(Me.Type)),
                                     Me.UserPrompt,
                                     Me.ItemTypeSpec,
                                     Me.WhereCondition,
                                     CStr(Me.IsContextMenuEnabled))
    End Function

    ''' <summary>
    ''' Element names match those written by XMLSerializeObject and differ from the field names
    ''' ("Prompt", "ItemType", "ContextEnabled"); CBool parses the "True"/"False" text written
    ''' there.
    ''' </summary>
    Public Sub New(rzXMLSerializedObject As XMLSerializedObject)
        Me.Name = rzXMLSerializedObject.GetValue("Name")
        Me.Type = CType(CInt(rzXMLSerializedObject.GetValue("Type")), SymbolicType)
        Me.UserPrompt = rzXMLSerializedObject.GetValue("Prompt")
        Me.ItemTypeSpec = rzXMLSerializedObject.GetValue("ItemType")
        Me.WhereCondition = rzXMLSerializedObject.GetValue("WhereCondition")
        Me.IsContextMenuEnabled = CBool(rzXMLSerializedObject.GetValue("ContextEnabled"))
    End Sub

    ''' <summary>
    ''' Emits one child node per field, with Type as integer text and the flag as CStr text, so the
    ''' XML constructor can parse both back.
    ''' </summary>
    Public Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As XmlNode Implements ICimeraSerializableXML.XMLSerializeObject
        Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing,
                                             rzXMLSerializer.CreateNode("Name", Me.Name),
                                             rzXMLSerializer.CreateNode("Type", CStr(CInt(Me.Type))),
                                             rzXMLSerializer.CreateNode("Prompt", Me.UserPrompt),
                                             rzXMLSerializer.CreateNode("ItemType", Me.ItemTypeSpec),
                                             rzXMLSerializer.CreateNode("WhereCondition", Me.WhereCondition),
                                             rzXMLSerializer.CreateNode("ContextEnabled", CStr(Me.IsContextMenuEnabled)))
    End Function

    ''' <summary>
    ''' Compares field by field and returns True at the first difference; VB string comparison
    ''' treats Nothing and "" as equal, so such a change is not reported.
    ''' </summary>
    Public Function IsChanged(rzOriginalSymbolic As QuerySymbolic) As Boolean
        If rzOriginalSymbolic.Name <> Me.Name Then
            Return True
        ElseIf rzOriginalSymbolic.Type <> Me.Type Then
            Return True
        ElseIf rzOriginalSymbolic.UserPrompt <> Me.UserPrompt Then
            Return True
        ElseIf rzOriginalSymbolic.ItemTypeSpec <> Me.ItemTypeSpec Then
            Return True
        ElseIf rzOriginalSymbolic.WhereCondition <> Me.WhereCondition Then
            Return True
        ElseIf rzOriginalSymbolic.IsContextMenuEnabled <> Me.IsContextMenuEnabled Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Example: ItemTypeSpec "ABC:V" with WhereCondition "X=1" gives "FIND [ABC] VERSION WHERE
    ''' X=1"; with "ABC" and no condition it gives "FIND [ABC]".
    ''' </summary>
    Public Function GetItemSelectCql() As String
        Dim zstrCql As String = "FIND "

        If Me.IsSelectVersion Then
            zstrCql = zstrCql & "[" & Me.GetItemTypeId & "] VERSION"
        Else
            zstrCql = zstrCql & "[" & Me.GetItemTypeId & "]"
        End If

        ' An empty or Nothing condition adds no WHERE clause.
        If Me.WhereCondition <> "" Then
            zstrCql = zstrCql & " WHERE " & Me.WhereCondition
        End If

        Return zstrCql
    End Function

    ''' <summary>
    ''' Example: "ABC:V" has length 5, minus the 2-character suffix leaves "ABC"; a spec without the
    ''' suffix is returned unchanged.
    ''' </summary>
    Public Function GetItemTypeId() As String
        If Me.ItemTypeSpec.EndsWith(VERSIONSUFFIX) Then
            Return Me.ItemTypeSpec.Substring(0, Me.ItemTypeSpec.Length - VERSIONSUFFIX.Length)
        Else
            Return Me.ItemTypeSpec
        End If
    End Function

    Public Function IsSelectVersion() As Boolean
        Return Me.ItemTypeSpec.EndsWith(VERSIONSUFFIX)
    End Function

    Public Shared Function IsReservedSymbolicName(rstrName As String) As Boolean
        ' Upper-casing first lets "myName" match; a Nothing name throws here.
        If rstrName.ToUpper = BUILTIN_MYNAME Then
            Return True
        ElseIf rstrName.ToUpper = BUILTIN_MYUSERID Then
            Return True
        ElseIf rstrName.ToUpper = BUILTIN_HOMEGROUP Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns a list holding a single entry whose text goes in the second string argument, with
    ''' the first left empty; GetAuditDetailsForDelete swaps these positions.
    ''' </summary>
    Public Function GetAuditDetailsForCreate(rzCache As CacheBase) As FieldActionsList
        Dim zzChanges As FieldActionsList
        Dim zstrSelectFromType As String

        zzChanges = New FieldActionsList

        ' Only select types describe item type, where condition and context flag, because the
        ' others do not use them.
        If Me.Type = SymbolicType.SelectItem OrElse Me.Type = SymbolicType.SelectMultipleItems Then
            zstrSelectFromType = Me.ItemTypeSpec
            ' The full spec, including any ":V" suffix, is the cache lookup key; when no such type
            ' exists the raw spec is shown instead of the type's name.
            If rzCache.CITypes.Exists(Me.ItemTypeSpec) Then zstrSelectFromType = rzCache.CITypes.Item(Me.ItemTypeSpec).Name

            zzChanges.Add(New FieldAction(FieldAction.FieldChangeType.eDelta, "Symbolics", "",
                                          String.Concat("Name=", Me.Name, ",Type=", Me.Type.GetDescription,
                                                        ",User Prompt='", Me.UserPrompt, "',Item Type='", zstrSelectFromType,
                                                        "',Where Condition='", Me.WhereCondition, "',Context Menu=", Me.IsContextMenuEnabled.ToString)))
        Else
            zzChanges.Add(New FieldAction(FieldAction.FieldChangeType.eDelta, "Symbolics", "",
                                          String.Concat("Name=", Me.Name, ",Type=", Me.Type.GetDescription,
                                                        ",User Prompt='", Me.UserPrompt, "'")))

        End If

        Return zzChanges
    End Function

    ''' <summary>
    ''' Same text as GetAuditDetailsForCreate, placed in the first string argument with the second
    ''' left empty.
    ''' </summary>
    Public Function GetAuditDetailsForDelete(rzCache As CacheBase) As FieldActionsList
        Dim zzChanges As FieldActionsList
        Dim zstrSelectFromType As String

        zzChanges = New FieldActionsList

        If Me.Type = SymbolicType.SelectItem OrElse Me.Type = SymbolicType.SelectMultipleItems Then
            zstrSelectFromType = Me.ItemTypeSpec
            If rzCache.CITypes.Exists(Me.ItemTypeSpec) Then zstrSelectFromType = rzCache.CITypes.Item(Me.ItemTypeSpec).Name

            zzChanges.Add(New FieldAction(FieldAction.FieldChangeType.eDelta, "Symbolics",
                                          String.Concat("Name=", Me.Name, ",Type=", Me.Type.GetDescription,
                                                        ",User Prompt='", Me.UserPrompt, "',Item Type='", zstrSelectFromType,
                                                        "',Where Condition='", Me.WhereCondition, "',Context Menu=", Me.IsContextMenuEnabled.ToString), ""))
        Else
            zzChanges.Add(New FieldAction(FieldAction.FieldChangeType.eDelta, "Symbolics",
                                          String.Concat("Name=", Me.Name, ",Type=", Me.Type.GetDescription,
                                                        ",User Prompt='", Me.UserPrompt, "'"), ""))
        End If

        Return zzChanges
    End Function

    ''' <summary>
    ''' Returns two entries: the original's description in the delete position, then this instance's
    ''' in the create position. Each side picks its long or short form from its own Type, so
    ''' changing String to SelectItem gives a short entry followed by a long one.
    ''' </summary>
    Public Function GetAuditDetailsForUpdate(rzCache As CacheBase, rzOriginalSymbolic As QuerySymbolic) As FieldActionsList
        Dim zzChanges As FieldActionsList
        Dim zstrSelectFromType As String

        zzChanges = New FieldActionsList

        If rzOriginalSymbolic.Type = SymbolicType.SelectItem OrElse rzOriginalSymbolic.Type = SymbolicType.SelectMultipleItems Then
            zstrSelectFromType = rzOriginalSymbolic.ItemTypeSpec
            If rzCache.CITypes.Exists(rzOriginalSymbolic.ItemTypeSpec) Then zstrSelectFromType = rzCache.CITypes.Item(rzOriginalSymbolic.ItemTypeSpec).Name

            zzChanges.Add(New FieldAction(FieldAction.FieldChangeType.eDelta, "Symbolics",
                                          String.Concat("Name=", rzOriginalSymbolic.Name, ",Type=", rzOriginalSymbolic.Type.GetDescription,
                                                        ",User Prompt='", rzOriginalSymbolic.UserPrompt, "',Item Type='", zstrSelectFromType,
                                                        "',Where Condition='", rzOriginalSymbolic.WhereCondition, "',Context Menu=",
                                            rzOriginalSymbolic.IsContextMenuEnabled.ToString), ""))

        Else
            zzChanges.Add(New FieldAction(FieldAction.FieldChangeType.eDelta, "Symbolics",
                                                        String.Concat("Name=", rzOriginalSymbolic.Name, ",Type=", rzOriginalSymbolic.Type.GetDescription,
                                                                      ",User Prompt='", rzOriginalSymbolic.UserPrompt, "'"), ""))

        End If


        ' zstrSelectFromType is reassigned from this instance's spec so the original's resolved
        ' name is not reused.
        If Me.Type = SymbolicType.SelectItem OrElse Me.Type = SymbolicType.SelectMultipleItems Then
            zstrSelectFromType = Me.ItemTypeSpec
            If rzCache.CITypes.Exists(Me.ItemTypeSpec) Then zstrSelectFromType = rzCache.CITypes.Item(Me.ItemTypeSpec).Name

            zzChanges.Add(New FieldAction(FieldAction.FieldChangeType.eDelta, "Symbolics", "",
                                          String.Concat("Name=", Me.Name, ",Type=", Me.Type.GetDescription,
                                                        ",User Prompt='", Me.UserPrompt, "',Item Type='", zstrSelectFromType,
                                                        "',Where Condition='", Me.WhereCondition, "',Context Menu=", Me.IsContextMenuEnabled.ToString)))
        Else
            zzChanges.Add(New FieldAction(FieldAction.FieldChangeType.eDelta, "Symbolics", "",
                                          String.Concat("Name=", Me.Name, ",Type=", Me.Type.GetDescription,
                                                        ",User Prompt='", Me.UserPrompt, "'")))
        End If

        Return zzChanges
    End Function
End Class


''' <summary>
''' Members are keyed by their Name at the time they are added.
''' </summary>
<Serializable()>
Public Class QuerySymbolicCollection
    Inherits XMLSerializableKeyedCollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Copies through SerializeObject and the SerializedObject constructor rather than sharing
    ''' member references.
    ''' </summary>
    Public Function Clone() As QuerySymbolicCollection
        Return New QuerySymbolicCollection(Me.SerializeObject())
    End Function

    'This recreates a serializeable object from serialized data produced by
    'SerializeObject().
    Public Sub New(rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub

    'This recreates a serializable object from a restored XML Cache Definition.
    Public Sub New(rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject)
    End Sub

    Public Sub New(info As System.Runtime.Serialization.SerializationInfo,
                   context As System.Runtime.Serialization.StreamingContext)

        'This support .NET serialization, which isn't the recommended 
        'approach for Cloud persistence.
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Rehydration callback: each serialized member becomes a new QuerySymbolic added under its
    ''' Name.
    ''' </summary>
    Protected Overrides Sub NewMember(rzSO As SerializedObject)
        Me.Add(New QuerySymbolic(rzSO))
    End Sub

    ''' <summary>
    ''' XML counterpart of the callback above, building each member with the XML constructor.
    ''' </summary>
    Protected Overrides Sub NewMember(rzXMLSerializedObject As XMLSerializedObject)
        Me.Add(New QuerySymbolic(rzXMLSerializedObject))
    End Sub

    Public Sub Add(rzSymbolic As QuerySymbolic)
        AddItem(rzSymbolic, rzSymbolic.Name)
    End Sub

    Default Public Overloads ReadOnly Property Item(rstrKey As String) As QuerySymbolic
        Get
            Return DirectCast(MyBase.Item(rstrKey), QuerySymbolic)
        End Get
    End Property


    Default Public Overloads ReadOnly Property Item(rintIndex As Integer) As QuerySymbolic
        Get
            Return DirectCast(MyBase.Item(rintIndex), QuerySymbolic)
        End Get
    End Property

    ''' <summary>
    ''' Example: same count but one symbolic renamed gives True in the first loop, because the
    ''' original name no longer exists here.
    ''' </summary>
    Public Function IsChanged(rzOriginalSymbolics As QuerySymbolicCollection) As Boolean
        If rzOriginalSymbolics.Count <> Me.Count Then
            Return True
        Else
            For Each zzOriginalSymbolic As QuerySymbolic In rzOriginalSymbolics
                If Not Me.Exists(zzOriginalSymbolic.Name) Then
                    Return True
                ElseIf Me.Item(zzOriginalSymbolic.Name).IsChanged(zzOriginalSymbolic) Then
                    Return True
                End If
            Next

            For Each zzSymbolic As QuerySymbolic In Me
                If Not rzOriginalSymbolics.Exists(zzSymbolic.Name) Then
                    Return True
                End If
            Next

            Return False
        End If
    End Function

    ''' <summary>
    ''' Adds one entry per member, in enumeration order.
    ''' </summary>
    Public Function GetAuditDetailsForCreate(rzCache As CacheBase) As FieldActionsList
        Dim zzChanges As New FieldActionsList

        For Each zzSymbolic As QuerySymbolic In Me
            zzChanges.Add(zzSymbolic.GetAuditDetailsForCreate(rzCache))
        Next

        Return zzChanges
    End Function

    ''' <summary>
    ''' Mirror of GetAuditDetailsForCreate, using each member's delete form.
    ''' </summary>
    Public Function GetAuditDetailsForDelete(rzCache As CacheBase) As FieldActionsList
        Dim zzChanges As New FieldActionsList

        For Each zzSymbolic As QuerySymbolic In Me
            zzChanges.Add(zzSymbolic.GetAuditDetailsForDelete(rzCache))
        Next

        Return zzChanges
    End Function

    ''' <summary>
    ''' Matches by Name: originals missing here become deletes, changed ones become update pairs,
    ''' names found only here become creates, and unchanged ones add nothing. A rename therefore
    ''' appears as a delete plus a create, not as an update.
    ''' </summary>
    Public Function GetAuditDetailsForUpdate(rzCache As CacheBase, rzOriginalSymbolics As QuerySymbolicCollection) As FieldActionsList
        Dim zzChanges As New FieldActionsList

        For Each zzOriginalSymbolic As QuerySymbolic In rzOriginalSymbolics
            If Me.Exists(zzOriginalSymbolic.Name) Then
                If Me.Item(zzOriginalSymbolic.Name).IsChanged(zzOriginalSymbolic) Then
                    zzChanges.Add(Me.Item(zzOriginalSymbolic.Name).GetAuditDetailsForUpdate(rzCache, rzOriginalSymbolics.Item(zzOriginalSymbolic.Name)))
                End If
            Else
                zzChanges.Add(zzOriginalSymbolic.GetAuditDetailsForDelete(rzCache))
            End If
        Next

        For Each zzSymbolic As QuerySymbolic In Me
            If Not rzOriginalSymbolics.Exists(zzSymbolic.Name) Then
                zzChanges.Add(zzSymbolic.GetAuditDetailsForCreate(rzCache))
            End If
        Next

        Return zzChanges
    End Function
End Class
