' Two ADODB report helpers each open their own connection from a connection string and query
' Footerdetail rows whose type is in a caller-supplied list and whose mdate falls between two
' dates. The first counts distinct Pcode values. The second loads distinct party names into five
' caller-passed arrays. Each closes its connection in a Finally block.
Imports ADODB
Partial Public Class EvneVex

    Public Function RG_AccountInFooterdetail(ByVal constring As String, ByVal P_Type As Object, ByVal P_Dt1 As String, ByVal P_Dt2 As String) As Long
        ' On Error Resume Next
        Dim mErrorLogCls As New clsPmsErrorLog
        Dim mRsCount As Integer
        Dim mIntCount As Integer
        Dim mAcCon As New Connection
        mAcCon.Open(constring)
        Try
        Dim mRsRg_AccountInFooterdetail As New Recordset

        If mRsRg_AccountInFooterdetail.State = 1 Then mRsRg_AccountInFooterdetail.Close()
        ' P_Type is spliced in as raw list text, so "1,3" yields In (1,3); dates sit inside #
        ' delimiters and Between includes both ends.
        mRsRg_AccountInFooterdetail.Open("Select Distinct Footerdetail.Pcode From Footerdetail Where Footerdetail.type In (" & P_Type & ") And Footerdetail.mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "#", mAcCon, CursorTypeEnum.adOpenStatic)

        ' A static cursor lets RecordCount report the real row count, which gates the counting
        ' loop.
        mRsCount = mRsRg_AccountInFooterdetail.RecordCount
        mIntCount = 0
        If mRsCount > 0 Then
            ' Walking every row makes mIntCount match the distinct Pcode count; with no rows it
            ' stays 0.
            While mRsRg_AccountInFooterdetail.EOF = False
                mIntCount = mIntCount + 1
                mRsRg_AccountInFooterdetail.MoveNext()
            End While
        End If
        mRsRg_AccountInFooterdetail.Close()
        Finally
        ' State 1 means open, so only an open connection is closed.
        If mAcCon.State = 1 Then mAcCon.Close()
        End Try
        Return mIntCount
    End Function
    Public Function RG_AcNameInFooterdetail(ByVal constring As String, ByVal P_Type As Object, ByVal P_Dt1 As Object, ByVal P_Dt2 As Object, ByRef P_Marray As Object, ByRef P_Marray_SMan As Object, ByRef P_Marray_GTot As Object, ByRef P_Marray_Day As Object, ByRef P_Marray_Tot As Object) As Object
        ' On Error Resume Next
        Dim mErrorLogCls As New clsPmsErrorLog
        Dim mRsCount As Integer
        Dim mArrSize As Integer
        Dim mIntCount As Integer
        Dim mAcCon As New Connection
        mAcCon.Open(constring)
        Try
        Dim mRsRg_AcNameInFooterdetail As New Recordset
        mRsRg_AcNameInFooterdetail.Open("Select Distinct Party.Pname As Party  From Footerdetail INNER JOIN Party On Footerdetail.Pcode = Party.Pcode Where Footerdetail.type In (" & P_Type & ") And Footerdetail.mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# Order By Party.Pname ASC", mAcCon, CursorTypeEnum.adOpenStatic)
        mRsCount = mRsRg_AcNameInFooterdetail.RecordCount
        ' Three names give upper bound 2, so rows 0 to 2; zero names clamp to 0, leaving one empty
        ' row.
        mArrSize = mRsCount - 1
        If mArrSize < 0 Then mArrSize = 0
        ' ReDim without Preserve discards whatever the caller's arrays held.
        ReDim P_Marray(mArrSize, 1)
        ReDim P_Marray_SMan(mArrSize, 1)
        ReDim P_Marray_GTot(mArrSize, 1)
        ReDim P_Marray_Day(mArrSize, 1)
        ReDim P_Marray_Tot(mArrSize, 1)
        If mRsCount > 0 Then
            mIntCount = 0
            While mRsRg_AcNameInFooterdetail.EOF = False
                ' Only column 0 receives the name; column 1 of each array is left empty.
                P_Marray(mIntCount, 0) = mRsRg_AcNameInFooterdetail.Fields("Party").Value
                P_Marray_SMan(mIntCount, 0) = mRsRg_AcNameInFooterdetail.Fields("Party").Value
                P_Marray_GTot(mIntCount, 0) = mRsRg_AcNameInFooterdetail.Fields("Party").Value
                P_Marray_Day(mIntCount, 0) = mRsRg_AcNameInFooterdetail.Fields("Party").Value
                P_Marray_Tot(mIntCount, 0) = mRsRg_AcNameInFooterdetail.Fields("Party").Value
                mIntCount = mIntCount + 1
                mRsRg_AcNameInFooterdetail.MoveNext()
            End While
        End If
        mRsRg_AcNameInFooterdetail.Close()
        Finally
        If mAcCon.State = 1 Then mAcCon.Close()
        End Try
    End Function
End Class
