' ExtractText picks one of three paths and returns 0 on success, leaving the text in the ByRef
' builder: .docx files are unzipped and their XML parts walked node by node, text-flagged files
' are read whole, and anything else goes to an IFilter from LoadIFilter. The IFilter path calls
' Init once, then alternates GetChunk and GetText until chunks run out, and the filter is released
' in a Finally. Other failures are recorded in the supplied ErrorInfo, and AddError's result
' becomes the return value.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml

''' <summary>
''' Extracts plain text from a file. .docx files are read directly as zipped XML, files to be
''' treated as text as text, and every other type goes through the Windows IFilter that
''' query.dll returns for the path (where query.dll is missing, as under Mono, no text).
''' </summary>
Public Class TextFilter

#Region " Interfaces "

    ''' <summary>
    ''' Bit flags from STAT_CHUNK.flags; ExtractTextUsingIfilter reads text only when the value
    ''' equals CHUNK_TEXT exactly, so a chunk flagged as both text and value is skipped.
    ''' </summary>
    <Flags()>
    Enum CHUNKSTATE
        CHUNK_TEXT = &H1
        CHUNK_VALUE = &H2
        CHUNK_FILTER_OWNED_VALUE = &H4
    End Enum

    <Flags()>
    Enum IFILTER_INIT
        NONE = 0
        CANON_PARAGRAPHS = 1
        HARD_LINE_BREAKS = 2
        CANON_HYPHENS = 4
        CANON_SPACES = 8
        APPLY_INDEX_ATTRIBUTES = 16
        APPLY_CRAWL_ATTRIBUTES = 256
        APPLY_OTHER_ATTRIBUTES = 32
        INDEXING_ONLY = 64
        SEARCH_LINKS = 128
        FILTER_OWNED_VALUE_OK = 512
    End Enum

    ''' <summary>
    ''' HRESULTs are signed 32-bit values, so codes with the top bit set are written as negative
    ''' decimals; for example 0x80041700 becomes -2147215616. Only S_OK and FILTER_S_LAST_TEXT
    ''' decide control flow in the loops here.
    ''' </summary>
    Public Enum IFilterReturnCodes
        ' Primitive Codes
        S_OK = 0
        E_ACCESSDENIED = -2147024891 ' 0x80070005L;
        E_HANDLE = -2147024890 ' 0x80070006L;
        E_INVALIDARG = -2147024809 ' 0x80070057L;
        E_OUTOFMEMORY = -2147024882 ' 0x8007000EL;
        E_NOTIMPL = -2147467263 ' 0x80004001L;
        E_FAIL = -2147483640 ' 0x80000008L;

        ' Filtering Specific Status Codes
        FILTER_E_PASSWORD = -2147215605 ' 0x8004170BL;
        FILTER_E_UNKNOWNFORMAT = -2147215604 ' 0x8004170CL;
        FILTER_E_NO_TEXT = -2147215611 ' 0x80041705L;
        FILTER_E_END_OF_CHUNKS = -2147215616 ' 0x80041700L;
        FILTER_E_NO_MORE_TEXT = -2147215615 ' 0x80041701L;
        FILTER_E_NO_MORE_VALUES = -2147215614 ' 0x80041702L;
        FILTER_E_ACCESS = -2147215613 ' 0x80041703L;
        FILTER_W_MONIKER_CLIPPED = 268036 ' 0x00041704L;
        FILTER_E_EMBEDDING_UNAVAILABLE = -2147215609 ' 0x80041707L;
        FILTER_E_LINK_UNAVAILABLE = -2147215608 ' 0x80041708L;
        FILTER_S_LAST_TEXT = 268041 ' 0x00041709L;
        FILTER_S_LAST_VALUES = 268042 ' 0x0004170AL;
    End Enum


#End Region

    <ComImport(), Guid("00000000-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IUnknown
        <PreserveSig()>
        Function QueryInterface(ByRef riid As Guid, ByRef pVoid As IntPtr) As IntPtr

        <PreserveSig()>
        Function AddRef() As IntPtr

        <PreserveSig()>
        Function Release() As IntPtr
    End Interface

    ''' <summary>
    ''' Native entry point that finds the filter registered for the path's type; it returns an
    ''' HRESULT and hands the filter back through ppIUnk. Where query.dll cannot be loaded, the
    ''' first call raises DllNotFoundException.
    ''' </summary>
    <DllImport("query.dll", CharSet:=CharSet.Unicode, SetLastError:=True, ExactSpelling:=True)>
    Private Shared Function LoadIFilter(ByVal pwcsPath As String,
        <MarshalAs(UnmanagedType.IUnknown)> ByVal pUnkOuter As Object,
        ByRef ppIUnk As IFilter) As Int32
    End Function

    ''' <summary>
    ''' Passes Nothing as the outer unknown, so no COM aggregation is requested, and turns every
    ''' non-S_OK result into Nothing, so a missing filter and a failed load look the same to
    ''' callers.
    ''' </summary>
    Private Shared Function LoadIFilter(ByVal rstrFilename As String) As IFilter
        Dim lzPUnkOuter As IUnknown = Nothing
        Dim lzPPIUnk As IFilter = Nothing
        Dim lintReturn As Int32 = LoadIFilter(rstrFilename, lzPUnkOuter, lzPPIUnk)

        If lintReturn <> IFilterReturnCodes.S_OK Then
            Return Nothing
        Else
            Return lzPPIUnk
        End If

    End Function

    Public Shared Function IsParseable(ByVal filename As String) As Boolean
        Return LoadIFilter(filename) IsNot Nothing
    End Function

    ''' <summary>
    ''' COM dispatches by slot, so these members must stay in the native method order. Init,
    ''' GetValue and BindRegion lack PreserveSig, so a failing HRESULT from them becomes an
    ''' exception; GetChunk and GetText return their HRESULT for the loops to test.
    ''' </summary>
    <ComImport(), Guid("89BCB740-6119-101A-BCB7-00DD010655AF"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Interface IFilter

        Sub Init(<MarshalAs(UnmanagedType.U4)> ByVal grfFlags As IFILTER_INIT,
                    ByVal cAttributes As Int32,
                    <MarshalAs(UnmanagedType.LPArray, sizeparamindex:=1)> ByVal aAttributes As FULLPROPSPEC(),
                    ByRef pdwFlags As Int32)

        <PreserveSig()>
        Function GetChunk(ByRef pStat As STAT_CHUNK) As Integer

        ''' <summary>
        ''' pcwcBuffer goes in as the buffer capacity in characters and comes back as the number of
        ''' characters written.
        ''' </summary>
        <PreserveSig()>
        Function GetText(ByRef pcwcBuffer As Int32,
            <MarshalAs(UnmanagedType.LPWStr)> ByVal buffer As System.Text.StringBuilder) As Int32

        Sub GetValue(ByRef ppPropValue As UIntPtr)

        Sub BindRegion(<MarshalAs(UnmanagedType.Struct)> ByVal origPos As FILTERREGION,
                    ByRef riid As Guid, ByRef ppunk As UIntPtr)

    End Interface

    ''' <summary>
    ''' Sequential layout mirrors the native structure field for field; reordering or retyping a
    ''' field would shift everything after it when GetChunk fills the structure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure STAT_CHUNK

        Public idChunk As Int32
        <MarshalAs(UnmanagedType.U4)> Public breakType As CHUNK_BREAKTYPE
        <MarshalAs(UnmanagedType.U4)> Public flags As CHUNKSTATE
        Public locale As Int32
        <MarshalAs(UnmanagedType.Struct)> Public attribute As FULLPROPSPEC
        Public idChunkSource As Int32
        Public cwcStartSource As Int32
        Public cwcLenSource As Int32
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure FULLPROPSPEC

        Public guidPropSet As Guid
        Public psProperty As PROPSPEC
    End Structure

    <StructLayoutAttribute(LayoutKind.Sequential)>
    Public Structure PROPSPEC

        Public ulKind As Integer
        Public propid As Integer
        Public lpwstr As IntPtr
    End Structure

    Public Enum CHUNK_BREAKTYPE

        CHUNK_NO_BREAK = 0
        CHUNK_EOW = 1
        CHUNK_EOS = 2
        CHUNK_EOP = 3
        CHUNK_EOC = 4
    End Enum

    <StructLayout(LayoutKind.Sequential)>
    Public Structure FILTERREGION
        Public idChunk As UInt32
        Public cwcStart As UInt32
        Public cwcExtent As UInt32
    End Structure

#Region " Constants "
    ''' <summary>
    ''' Hex literals above &amp;H7FFFFFFF assigned to Integer are negative, so
    ''' FILTER_E_END_OF_CHUNKS here equals the enum's -2147215616 and the two compare equal.
    ''' </summary>
    Public Class Constants

        Public Const PID_STG_DIRECTORY As Integer = 2
        Public Const PID_STG_CLASSID As Integer = 3
        Public Const PID_STG_STORAGETYPE As Integer = 4
        Public Const PID_STG_VOLUME_ID As Integer = 5
        Public Const PID_STG_PARENT_WORKID As Integer = 6
        Public Const PID_STG_SECONDARYSTORE As Integer = 7
        Public Const PID_STG_FILEINDEX As Integer = 8
        Public Const PID_STG_LASTCHANGEUSN As Integer = 9
        Public Const PID_STG_NAME As Integer = 10
        Public Const PID_STG_PATH As Integer = 11
        Public Const PID_STG_SIZE As Integer = 12
        Public Const PID_STG_ATTRIBUTES As Integer = 13
        Public Const PID_STG_WRITETIME As Integer = 14
        Public Const PID_STG_CREATETIME As Integer = 15
        Public Const PID_STG_ACCESSTIME As Integer = 16
        Public Const PID_STG_CHANGETIME As Integer = 17
        Public Const PID_STG_CONTENTS As Integer = 19
        Public Const PID_STG_SHORTNAME As Integer = 20

        Public Const FILTER_E_END_OF_CHUNKS As Integer = &H80041700
        Public Const FILTER_E_NO_MORE_TEXT As Integer = &H80041701
        Public Const FILTER_E_NO_MORE_VALUES As Integer = &H80041702
        Public Const FILTER_E_NO_TEXT As Integer = &H80041705
        Public Const FILTER_E_NO_VALUES As Integer = &H80041706
        Public Const FILTER_S_LAST_TEXT As Integer = &H41709

    End Class
#End Region

    'Return 0 if successful
    Public Shared Function ExtractText(ByVal rstrFilepath As String,
                                       ByVal rblnTreatAsTextFile As Boolean,
                                       ByRef rzExtractedText As StringBuilder,
                                       rzErr As ErrorInfo) As Integer
        Try

            ' Compared upper-cased, so ".docx" and ".DOCX" both match. This check runs before
            ' rblnTreatAsTextFile is looked at, so a .docx is always unzipped.
            If rstrFilepath.ToUpper.EndsWith(".DOCX") Then
                'In memory, extract the text from the document.xml file in the .docx
                'since we can't use the IFilter interface to check for empty search criteria
                Return ExtractTextFromDocX(rstrFilepath, rzExtractedText, rzErr)
            End If

            Dim lzIfilter As IFilter = Nothing
            Try
                ' ReadAllText loads the whole file at once and detects the encoding from a byte
                ' order mark, defaulting to UTF-8.
                If rblnTreatAsTextFile Then
                    ' A text file is read as text whatever its extension (a filter loaded for a
                    ' dummy .txt name was never given the file).
                    rzExtractedText = New StringBuilder(File.ReadAllText(rstrFilepath)) : Return 0
                Else
                    lzIfilter = LoadIFilter(rstrFilepath)
                End If
                ' No filter for the type counts as success: 0 is returned and rzExtractedText
                ' keeps whatever the caller passed in.
                If lzIfilter Is Nothing Then
                    'There is no iFilter for that file type
                    Return (0)
                End If
                Return ExtractTextUsingIfilter(rstrFilepath, lzIfilter, rzExtractedText, rzErr)
            Finally
                If Not lzIfilter Is Nothing Then
                    Marshal.ReleaseComObject(lzIfilter)
                End If
            End Try

        Catch ex As OutOfMemoryException

            Throw

        Catch ex As DllNotFoundException
            ' No IFilter here (query.dll is Windows only): as for a type that has no filter.
            Return 0

        Catch ex As Exception
            ' Any other failure, including the exception thrown after ten failed Init attempts, is
            ' recorded as CIM223 for this path.
            Return rzErr.AddError(CimeraError.CIM223(rstrFilepath, ex))
        End Try
    End Function

    Private Shared Function ExtractTextUsingIfilter(ByVal rstrFilepath As String, ByVal rzIfilter As IFilter, ByRef rzExtractedText As StringBuilder, rzErr As ErrorInfo) As Integer

        Dim lzInfo As New StringBuilder
        Dim lzChunk As STAT_CHUNK = New STAT_CHUNK

        Dim lzFilterInit As IFILTER_INIT = IFILTER_INIT.NONE
        Dim lintFlags As Integer = 0
        Dim lintResult As Integer

        'May get an ExecutionEngineException in the following line
        For lintScanLoop = 1 To 10
            ' Init is retried up to ten times when it throws NullReferenceException, logging
            ' CIM262 with the attempt number and sleeping 10 s between tries. One file can stall
            ' extraction for about 90 s (nine sleeps) before the tenth failure throws; any other
            ' exception leaves at once.
            Try
                rzIfilter.Init(lzFilterInit, 0, Nothing, lintFlags)
                Exit For
            Catch ex As NullReferenceException
                If lintScanLoop = 10 Then
                    Throw New Exception("ExtractText:ziFilter.Init> NullReferenceException thrown 10 times", ex)
                End If
                rzErr.AddError(CimeraError.CIM262(rstrFilepath, lintScanLoop, ex))
                Try
                    System.Threading.Thread.Sleep(10000)
                Catch lzAbortEx As System.Threading.ThreadAbortException
                    'Sometimes a Thread abort exception
                End Try
            End Try
        Next

        ' GetChunk is called once before the loop and again at its end. The walk stops at the
        ' first code other than S_OK, normally FILTER_E_END_OF_CHUNKS; an error code also ends it
        ' quietly, and the text gathered so far is still returned with 0.
        lintResult = rzIfilter.GetChunk(lzChunk)
        Do While lintResult = IFilterReturnCodes.S_OK

            If (lzChunk.flags = CHUNKSTATE.CHUNK_TEXT) Then
                ' This will pull the text out of the chunk
                Dim pcwcBuffer As Integer = 60000
                Dim lintReturn As Integer = 0
                ' lintReturn starts at 0 (S_OK), so GetText runs at least once per chunk; the loop
                ' continues through FILTER_S_LAST_TEXT and ends on FILTER_E_NO_MORE_TEXT or any
                ' failure code.
                Do While lintReturn = IFilterReturnCodes.FILTER_S_LAST_TEXT OrElse lintReturn = IFilterReturnCodes.S_OK
                    ' Reset on each pass because GetText overwrites it with the count of
                    ' characters it wrote.
                    pcwcBuffer = 60000

                    Dim lzBuffer As New StringBuilder(pcwcBuffer)
                    lintReturn = rzIfilter.GetText(pcwcBuffer, lzBuffer)

                    ' Appends at most the reported count: if GetText reports 1200 characters and
                    ' the builder holds 1200, all 1200 are taken; a zero count or an empty builder
                    ' adds nothing.
                    If pcwcBuffer > 0 AndAlso lzBuffer.Length > 0 Then
                        lzInfo.Append(lzBuffer.ToString(0, Math.Min(pcwcBuffer, lzBuffer.Length)))
                    End If
                Loop
            End If
            lintResult = rzIfilter.GetChunk(lzChunk)
        Loop
        rzExtractedText = lzInfo
        Return 0

    End Function

    ''' <summary>
    ''' Only each entry's file name is tested, not its folder, so word/header1.xml matches the
    ''' HEADER prefix and a DOCUMENT.XML in any folder is read. Any exception, from a non-zip file
    ''' to malformed XML, is swallowed; text from earlier entries is kept and 0 is still returned.
    ''' </summary>
    Private Shared Function ExtractTextFromDocX(ByVal rstrFilepath As String, ByRef rzExtractedText As StringBuilder, rzErr As ErrorInfo) As Integer

        Dim lzText As New StringBuilder()
        Try
            Using lzZipArchive = ZipFile.OpenRead(rstrFilepath)
                For Each lzEntry In lzZipArchive.Entries
                    Dim lstrEntryName = lzEntry.Name.ToUpper
                    If lstrEntryName.EndsWith(".XML") Then
                        If lstrEntryName = "DOCUMENT.XML" OrElse
                            lstrEntryName = "FOOTNOTES.XML" OrElse
                           lstrEntryName = "ENDNOTES.XML" OrElse
                           lstrEntryName.StartsWith("FOOTER") OrElse
                           lstrEntryName.StartsWith("HEADER") Then
                            ExtractTextFromXmlFile(lzEntry, lzText)
                        End If
                    End If
                Next
            End Using
        Catch ex As Exception
            ' Do nothing
        End Try

        rzExtractedText = lzText
        Return 0

    End Function

    Private Shared Sub ExtractTextFromXmlFile(ByVal rEntry As ZipArchiveEntry, ByVal rExtractedText As StringBuilder)

        Using lzStream = rEntry.Open()
            Using lzTextReader = New StreamReader(lzStream)
                Dim lzDoc As New XmlDocument
                ' With no resolver, external DTDs and entities referenced by the part are not
                ' fetched.
                lzDoc.XmlResolver = Nothing
                lzDoc.LoadXml(lzTextReader.ReadToEnd)
                ExtractTextFromXml(lzDoc.DocumentElement, rExtractedText)
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Depth-first walk that appends text nodes verbatim, a tab for each w:tab element before its
    ''' children and CRLF after each w:p paragraph; attributes, comments and CDATA add nothing.
    ''' Element names are matched with their prefix, so only the w: prefix is recognised.
    ''' </summary>
    Private Shared Sub ExtractTextFromXml(ByVal rXmlNode As XmlNode, ByVal rExtractedText As StringBuilder)

        Select Case rXmlNode.NodeType

            Case XmlNodeType.SignificantWhitespace, XmlNodeType.Whitespace
                ' Adds one space unless the text already ends in one: after "ab " nothing is
                ' added, after "ab" a space is. With PreserveWhitespace left False, LoadXml drops
                ' insignificant whitespace, so this branch mainly sees xml:space="preserve"
                ' content.
                If Not (rExtractedText.Length <> 0 AndAlso rExtractedText(rExtractedText.Length - 1) = " "c) Then
                    rExtractedText.Append(" ")
                End If

            Case XmlNodeType.Text
                rExtractedText.Append(rXmlNode.InnerText)

            Case XmlNodeType.Element
                If rXmlNode.Name.ToUpper = "W:TAB" Then
                    rExtractedText.Append(vbTab)
                End If
                If rXmlNode.HasChildNodes Then
                    For Each lzChildNode As XmlNode In rXmlNode.ChildNodes
                        ExtractTextFromXml(lzChildNode, rExtractedText)
                    Next
                End If

                If rXmlNode.Name.ToUpper = "W:P" Then
                    rExtractedText.Append(vbCrLf)
                End If

        End Select

    End Sub


End Class
