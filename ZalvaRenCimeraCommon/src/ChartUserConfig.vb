' Holds a chart's settings: two grouping fields, chart type, data format, date grouping period,
' and optional 3D rotation and scale. Two persisted forms exist. The positional SerializedObject
' keeps each setting at a fixed index, which SerializeObject and its matching constructor must
' agree on. The named XML form has a reader that tolerates older documents missing newer settings.
' Clone round-trips through the positional form, and IsChanged compares an edited copy against the
' original.
Imports System.Xml

Public Class ChartUserConfig
    Implements ICimeraSerializableXML

    Public GroupByField1 As String
    Public GroupByField2 As String
    Public Type As ChartType
    Public GroupingPeriod As DateGroupingPeriod

    Public DataFormat As ChartDataFormat

    ''' <summary>Additional RowPicker parameters</summary>
    Public Transform3dXRotation As Integer
    Public Transform3dYRotation As Integer
    Public Transform3dZRotation As Integer
    Public Transform3dScale As Integer

    ''' <summary>
    ''' Each 3D variant is its base value plus 5 (BarChart 10, BarChart3D 15). Values are persisted
    ''' as integers, so renumbering a member breaks stored configurations.
    ''' </summary>
    Public Enum ChartType
        BarChart = 10
        BarChart3D = 15

        BarChartStack = 20
        BarChartStack3D = 25

        ColumnChart = 30
        ColumnChart3D = 35

        ColumnChartStack = 40
        ColumnChartStack3D = 45

        PieChart = 50
        PieChart3D = 55

        LineChart = 60
        LineChart3D = 65

        DoughnutChart = 70
        DoughnutChart3D = 75
    End Enum

    Public Enum DateGroupingPeriod
        Day = 10
        Week = 20
        Month = 30
        Year = 40
    End Enum

    ''' <summary>
    ''' 0 is also what the XML reader falls back to when a document has no DataFormat node.
    ''' </summary>
    Public Enum ChartDataFormat
        UnsummarizedData = 0

        ''' <summary>Groups data by the 1st column</summary>
        GroupedByFirstCol = 1

        ''' <summary>Groups data by the 1st AND 2nd columns</summary>
        GroupedByFirstTwoCols = 2
        SingleResultsRow = 3
    End Enum

    Public Sub New(rstrGroupByField1 As String, rstrGroupByField2 As String, reChartType As ChartType, reDataFormat As ChartDataFormat, reDateGroupingPeriod As DateGroupingPeriod, Optional rintTransform3dXRotation As Integer = 0, Optional rintTransform3dYRotation As Integer = 0, Optional rintTransform3dZRotation As Integer = 0, Optional rintTransform3dScale As Integer = 0)
        GroupByField1 = rstrGroupByField1
        GroupByField2 = rstrGroupByField2
        Type = reChartType
        DataFormat = reDataFormat
        GroupingPeriod = reDateGroupingPeriod
        Me.Transform3dXRotation = rintTransform3dXRotation
        Me.Transform3dYRotation = rintTransform3dYRotation
        Me.Transform3dZRotation = rintTransform3dZRotation
        Me.Transform3dScale = rintTransform3dScale
    End Sub

    ''' <summary>
    ''' Returns True at the first differing setting and False only if all nine match. The argument
    ''' must not be Nothing. Strings compare with VB's &lt;&gt; operator, under which Nothing and an
    ''' empty string count as equal.
    ''' </summary>
    Public Function IsChanged(rzOriginalConfig As ChartUserConfig) As Boolean
        Select Case True
            Case rzOriginalConfig.GroupByField1 <> GroupByField1 : Return True
            Case rzOriginalConfig.GroupByField2 <> GroupByField2 : Return True
            Case rzOriginalConfig.Type <> Type : Return True
            Case rzOriginalConfig.DataFormat <> DataFormat : Return True
            Case rzOriginalConfig.GroupingPeriod <> GroupingPeriod : Return True

            Case rzOriginalConfig.Transform3dXRotation <> Transform3dXRotation : Return True
            Case rzOriginalConfig.Transform3dYRotation <> Transform3dYRotation : Return True
            Case rzOriginalConfig.Transform3dZRotation <> Transform3dZRotation : Return True
            Case rzOriginalConfig.Transform3dScale <> Transform3dScale : Return True


            Case Else : Return False
        End Select
    End Function

    ''' <summary>
    ''' Any new setting must be added to both SerializeObject and the positional constructor, or the
    ''' clone silently loses it.
    ''' </summary>
    Public Function Clone() As ChartUserConfig
        Return New ChartUserConfig(Me.SerializeObject)

    End Function


    ''' <summary>
    ''' Indexes 0-8 must follow SerializeObject's order. First come the two grouping fields, then
    ''' type, data format and grouping period as integer strings (PieChart3D is read from "55"),
    ''' then the four 3D integers.
    ''' </summary>
    Public Sub New(rzSO As SerializedObject)
        GroupByField1 = rzSO.GetString(0)
        GroupByField2 = rzSO.GetString(1)
        Type = CType(CInt(rzSO.GetString(2)), ChartType)
        DataFormat = CType(CInt(rzSO.GetString(3)), ChartDataFormat)
        GroupingPeriod = CType(CInt(rzSO.GetString(4)), DateGroupingPeriod)

        Transform3dXRotation = rzSO.GetInt(5)
        Transform3dYRotation = rzSO.GetInt(6)
        Transform3dZRotation = rzSO.GetInt(7)
        Transform3dScale = rzSO.GetInt(8)
    End Sub

    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        ' Enums are written as integer strings and the 3D values as plain integers, matching
        ' GetString and GetInt on the reading side.
        Return New SerializedObject(Me.GetType.Name, Nothing, {GroupByField1, GroupByField2, CStr(CInt(Type)), CStr(CInt(DataFormat)), CStr(CInt(GroupingPeriod)), Transform3dXRotation, Transform3dYRotation, Transform3dZRotation, Transform3dScale})
    End Function

    ''' <summary>
    ''' Nodes are looked up by name, so their order in the document does not matter. DataFormat and
    ''' the four 3D nodes are optional, each with its own fallback.
    ''' </summary>
    Public Sub New(rzXMLSerializedObject As XMLSerializedObject)
        Me.GroupByField1 = (rzXMLSerializedObject.GetValue("GroupByField1"))
        Me.GroupByField2 = (rzXMLSerializedObject.GetValue("GroupByField2"))
        Me.Type = CType(CInt(rzXMLSerializedObject.GetValue("ChartType")), ChartType)
        Me.GroupingPeriod = CType(CInt(rzXMLSerializedObject.GetValue("DateGroupingPeriod")), DateGroupingPeriod)
        If rzXMLSerializedObject.Exists("DataFormat") Then
            Me.DataFormat = CType(CInt(rzXMLSerializedObject.GetValue("DataFormat")), ChartDataFormat)
        Else
            ' Legacy support: before DataFormat was implemented, GroupByField2 represented grouping field for the 2nd series
            Me.DataFormat = ChartDataFormat.UnsummarizedData
        End If
        ' Each missing node reads as "0", so an older document loads with no rotation and a scale
        ' of 0.
        Me.Transform3dXRotation = CInt(rzXMLSerializedObject.GetValue("XRotation", "0"))
        Me.Transform3dYRotation = CInt(rzXMLSerializedObject.GetValue("YRotation", "0"))
        Me.Transform3dZRotation = CInt(rzXMLSerializedObject.GetValue("ZRotation", "0"))
        Me.Transform3dScale = CInt(rzXMLSerializedObject.GetValue("Scale", "0"))
    End Sub

    Public Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As XmlNode Implements ICimeraSerializableXML.XMLSerializeObject
        ' Always writes all nine nodes, including those the reader treats as optional. Node names
        ' must match the ones the XML constructor looks up.
        Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing, New XmlNode() {rzXMLSerializer.CreateNode("GroupByField1", GroupByField1), rzXMLSerializer.CreateNode("GroupByField2", GroupByField2), rzXMLSerializer.CreateNode("ChartType", CStr(CInt(Type))), rzXMLSerializer.CreateNode("DataFormat", CStr(CInt(DataFormat))), rzXMLSerializer.CreateNode("DateGroupingPeriod", CStr(CInt(GroupingPeriod))), rzXMLSerializer.CreateNode("XRotation", CStr(Me.Transform3dXRotation)), rzXMLSerializer.CreateNode("YRotation", CStr(Me.Transform3dYRotation)), rzXMLSerializer.CreateNode("ZRotation", CStr(Me.Transform3dZRotation)), rzXMLSerializer.CreateNode("Scale", CStr(Me.Transform3dScale))})
    End Function

End Class
