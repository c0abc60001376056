Imports System.Data.SqlClient.SqlConnection
Imports System.Data.SqlClient.SqlException
Imports System.Data.SqlClient.SqlCommand
Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web.Script.Serialization
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic.Constants

Partial Module pmsMdlGSTReports

    'Returns checkdigit for GSTIN
    Function GenerateCheckSum(ByVal GSTIN As String) As Char
        '---------------------------------------------------------------------------------------------------
        ' GSTIN Format - <STATE CODE (2 CHAR)><PAN (10 CHAR>><ENTITY CODE AT THE STATE LEVEL (1 CHAR)><DEFAULT CHAR (Z) (1 CHAR)><CHECKSUM DIGIT(1 CHAR)>
        ' GSTIN Format - <2><10><1><1><1>
        '      THE ENTIRE GSTIS IS CONSIDERED AS A STRING FOR CHECK DIGIT CALCULATION
        '      A WEIGHT OF 1 OR 2 IS ASSIGNED TO EACH CHARACTER BASED ON ITS POSITION IN THE GSTIN STRING
        '      SUCCESSIVE WEIGHTS ARE ALTERNATING BETWEEN 1 AND 2
        ' STEP 1 - CHARACTERS ARE REPLACED BY THEIR CODE POINT VALUES. 
        '           THIS IS ACHIEVED BY TAKING INDEX OF THE CHARACTER IN THE CHECKSUM_CHARS STRING (ABOVE CONSTANT)
        '           EXAMPLECHARACTER '0' WILL BE TAKEN BY CODE POINT 0, CHARACTER '1' WILL BE TAKEN BY CODE POINT 1 AND SO ON
        '           HENCHE A NUMERIC CHARACTER WILL BE REPLACED BY ITS VALUE.
        '           A ALPHABETICAL CHARACTER (UPPER CASE) WILL BE REPLACED BY A CODE POINT OF 10 (FOR A) TO 35 (FOR Z)
        ' STEP 2 - MULTIPLY CODE POINT WITH WEIGHT AND ADD THE QUOTIENT AND THE REMAINDER OF THE PRODUCT DIVIDED BY 36
        ' STEP 3 - PRODUCTS ARE SUMMED TO GET SUM_PROD
        ' STEP 4 - SUM_PROD IS DIVIDED BY 36 (NUMBER OF CHARACTER IN CHECKSUM_CHARS) AND THE REMAINDER IS SUBTRACTED FROM 36 TO GET CHECKSUM_RESULT
        ' STEP 5 - CHECKSUM_RESULT IS DIVIDED BY 36 AND THE REMAINDER IS USED FOR CHECKSUM_RESULT
        ' STEP 6 - CHECKSUM_CHARS(CHECKSUM_RESULT) GIVES THE CHECK CHARACTER 
        '---------------------------------------------------------------------------------------------------
        Dim GSTIN_LEN As Integer = 0
        Dim GSTIN_ARR() As Char
        Dim CKSUM_CHARS_ARR() As Char
        Dim CKSUM_CHARS_LEN As Integer = 0
        Dim CKSUM_IDX As Integer = 0
        ' The weight must start at 2, because the alternation below is anchored to the last
        ' character.
        Dim IDX_WT As Integer = 2
        Dim IDX_CP As Integer = 0
        Dim IDX_PROD As Integer = 0
        Dim SUM_PROD As Integer = 0
        Dim MOD_VALUE As Integer = 0
        Dim CKSUM_DGT As Integer = 0
        Dim TOTAL_PROD As Integer = 0

        ' Nothing and the empty string are both rejected here, so no check character is ever
        ' produced for them.
        If (String.IsNullOrEmpty(GSTIN)) Then
            Throw New Exception("GSTIN supplied for checkdigit calculation is null")
        Else
            CKSUM_CHARS_ARR = CHECKSUM_CHARS.ToCharArray()

            'to use GSTIN in UPPER case only
            GSTIN_ARR = GSTIN.ToUpper.ToCharArray()
            CKSUM_CHARS_LEN = CKSUM_CHARS_ARR.Length

            ' The scan runs right to left and IDX_WT starts at 2, so the rightmost supplied
            ' character always gets weight 2. Supplying one character more or fewer shifts every
            ' weight.
            For IDX_CP = GSTIN_ARR.Length - 1 To 0 Step -1
                ' The value -1 stays when the character is not found in CHECKSUM_CHARS.
                CKSUM_IDX = -1

                ' The search is case sensitive, which is why GSTIN was upper-cased before this
                ' loop.
                For IDW_PROD As Integer = 0 To CKSUM_CHARS_ARR.Length - 1
                    If (CKSUM_CHARS_ARR(IDW_PROD) = GSTIN_ARR(IDX_CP)) Then
                        CKSUM_IDX = IDW_PROD
                        Exit For
                    End If
                Next

                TOTAL_PROD = IDX_WT * CKSUM_IDX

                ' Weights alternate 2, 1, 2, 1 moving leftwards, whatever the length of GSTIN.
                If (IDX_WT = 2) Then
                    IDX_WT = 1
                Else
                    IDX_WT = 2
                End If

                'Compute the first digit 1/36 * CKSUM_Value
                'Compute the second digit 1% 36 * CKSUM_Value
                IDX_PROD = (TOTAL_PROD \ CKSUM_CHARS_LEN) + (TOTAL_PROD Mod CKSUM_CHARS_LEN)
                ' The product is folded back below 36 by adding its quotient and remainder. For
                ' example, 'Z' (35) at weight 2 gives 70, and 70 \ 36 + 70 Mod 36 = 1 + 34 = 35.
                ' At weight 1 every code point is already below 36 and stays unchanged.
                SUM_PROD = SUM_PROD + IDX_PROD
            Next IDX_CP

            ' The outer Mod turns a result of 36 into 0, keeping the index inside CHECKSUM_CHARS.
            ' For example, SUM_PROD 72 gives (36 - 0) Mod 36 = 0, so '0'. SUM_PROD 50 gives 36 -
            ' 14 = 22, so 'M'.
            MOD_VALUE = (CKSUM_CHARS_LEN - (SUM_PROD Mod CKSUM_CHARS_LEN)) Mod CKSUM_CHARS_LEN
            GenerateCheckSum = CKSUM_CHARS_ARR(MOD_VALUE)
        End If

    End Function

#Region "Code to Create Columns For E invoicing"
    Private Sub MRV_EINVOICINGCOLUMN1(dtAdv As DataTable)
        ' Any failing Add is skipped and the next column is still tried. A name already present in
        ' the table is left as it was, and a table that is Nothing gets no columns.
        On Error Resume Next
        ' Columns are added in this order, so this order is the column order of the header table.
        dtAdv.Columns.Add(New DataColumn("Supply Type code *"))
        dtAdv.Columns.Add(New DataColumn("Reverse Charge"))
        dtAdv.Columns.Add(New DataColumn("e-Comm GSTIN"))
        dtAdv.Columns.Add(New DataColumn("Igst On Intra"))
        dtAdv.Columns.Add(New DataColumn("Document Type *"))
        dtAdv.Columns.Add(New DataColumn("Document Number *"))
        dtAdv.Columns.Add(New DataColumn("Document Date (DD/MM/YYYY) *"))
        dtAdv.Columns.Add(New DataColumn("Buyer GSTIN *"))
        dtAdv.Columns.Add(New DataColumn("Buyer Legal Name *"))
        dtAdv.Columns.Add(New DataColumn("Buyer Trade Name"))
        dtAdv.Columns.Add(New DataColumn("Buyer POS *"))
        dtAdv.Columns.Add(New DataColumn("Buyer Addr1 *"))
        dtAdv.Columns.Add(New DataColumn("Buyer Addr2"))
        dtAdv.Columns.Add(New DataColumn("Buyer Location *"))
        dtAdv.Columns.Add(New DataColumn("Buyer Pin Code"))
        dtAdv.Columns.Add(New DataColumn("Buyer State *"))
        dtAdv.Columns.Add(New DataColumn("Buyer Phone Number"))
        dtAdv.Columns.Add(New DataColumn("Buyer Email Id"))
        dtAdv.Columns.Add(New DataColumn("Dispatch Name"))
        dtAdv.Columns.Add(New DataColumn("Dispatch Addr1"))
        dtAdv.Columns.Add(New DataColumn("Dispatch Addr2"))
        dtAdv.Columns.Add(New DataColumn("Dispatch Location"))
        dtAdv.Columns.Add(New DataColumn("Dispatch Pin Code"))
        dtAdv.Columns.Add(New DataColumn("Dispatch State"))
        dtAdv.Columns.Add(New DataColumn("Shipping GSTIN"))
        dtAdv.Columns.Add(New DataColumn("Shipping Legal Name"))
        dtAdv.Columns.Add(New DataColumn("Shipping Trade Name"))
        dtAdv.Columns.Add(New DataColumn("Shipping Addr1"))
        dtAdv.Columns.Add(New DataColumn("Shipping Addr2"))
        dtAdv.Columns.Add(New DataColumn("Shipping Location"))
        dtAdv.Columns.Add(New DataColumn("Shipping Pin Code"))
        dtAdv.Columns.Add(New DataColumn("Shipping State"))
        dtAdv.Columns.Add(New DataColumn("Total Taxable value *"))
        dtAdv.Columns.Add(New DataColumn("Sgst Amt"))
        dtAdv.Columns.Add(New DataColumn("Cgst Amt"))
        dtAdv.Columns.Add(New DataColumn("Igst Amt"))
        dtAdv.Columns.Add(New DataColumn("Cess Amt"))
        dtAdv.Columns.Add(New DataColumn("State Cess Amt"))
        dtAdv.Columns.Add(New DataColumn("Discount"))
        dtAdv.Columns.Add(New DataColumn("Other charges"))
        dtAdv.Columns.Add(New DataColumn("Round off"))
        dtAdv.Columns.Add(New DataColumn("Total Invoice value *"))
        dtAdv.Columns.Add(New DataColumn("Shipping Bill No"))
        dtAdv.Columns.Add(New DataColumn("Shipping Bill Dt"))
        dtAdv.Columns.Add(New DataColumn("Port"))
        dtAdv.Columns.Add(New DataColumn("Supplier Refund"))
        dtAdv.Columns.Add(New DataColumn("Foreign Currency"))
        dtAdv.Columns.Add(New DataColumn("Country Code"))
        dtAdv.Columns.Add(New DataColumn("Export Duty Amount"))
        dtAdv.Columns.Add(New DataColumn("Trans ID"))
        dtAdv.Columns.Add(New DataColumn("Trans Name"))
        dtAdv.Columns.Add(New DataColumn("Trans Mode"))
        dtAdv.Columns.Add(New DataColumn("Distance "))
        dtAdv.Columns.Add(New DataColumn("Trans Doc No."))
        dtAdv.Columns.Add(New DataColumn("Trans Doc Date"))
        dtAdv.Columns.Add(New DataColumn("Vehicle No."))
        dtAdv.Columns.Add(New DataColumn("Vehicle Type"))
    End Sub
#End Region


#Region "Code to Create Columns For E invoicing"
    Private Sub MRV_EINVOICINGITEMSCOLUMN1(dtAdv As DataTable)
        ' As above, a failing Add is skipped without raising an error to the caller.
        On Error Resume Next
        ' These three document columns use the same names as in the header table. If both tables
        ' are matched on them, the names must be changed together.
        dtAdv.Columns.Add(New DataColumn("Document Type *"))
        dtAdv.Columns.Add(New DataColumn("Document Number *"))
        dtAdv.Columns.Add(New DataColumn("Document Date (DD/MM/YYYY) *"))

        dtAdv.Columns.Add(New DataColumn("Sl.No. *"))
        dtAdv.Columns.Add(New DataColumn("Product Description"))
        dtAdv.Columns.Add(New DataColumn("Is_Service *"))
        dtAdv.Columns.Add(New DataColumn("HSN code *"))
        dtAdv.Columns.Add(New DataColumn("Bar code"))
        dtAdv.Columns.Add(New DataColumn("Quantity *"))
        dtAdv.Columns.Add(New DataColumn("Free Quantity"))
        dtAdv.Columns.Add(New DataColumn("Unit *"))
        dtAdv.Columns.Add(New DataColumn("Unit Price *"))
        dtAdv.Columns.Add(New DataColumn("Gross Amount *"))
        dtAdv.Columns.Add(New DataColumn("Discount"))
        dtAdv.Columns.Add(New DataColumn("Pre Tax Value"))
        dtAdv.Columns.Add(New DataColumn("Taxable value *"))
        dtAdv.Columns.Add(New DataColumn("GST Rate (%) *"))
        dtAdv.Columns.Add(New DataColumn("Sgst Amt(Rs)"))
        dtAdv.Columns.Add(New DataColumn("Cgst Amt (Rs)"))
        dtAdv.Columns.Add(New DataColumn("Igst Amt (Rs)"))
        dtAdv.Columns.Add(New DataColumn("Cess Rate (%)"))
        dtAdv.Columns.Add(New DataColumn("Cess Amt Adval (Rs)"))
        dtAdv.Columns.Add(New DataColumn("Cess Non Adval Amt (Rs)"))
        dtAdv.Columns.Add(New DataColumn("State Cess Rate (%)"))
        dtAdv.Columns.Add(New DataColumn("State Cess Adval Amt (Rs)"))
        dtAdv.Columns.Add(New DataColumn("State Cess Non-Adval Amt (Rs)"))
        dtAdv.Columns.Add(New DataColumn("Other Charges"))
        dtAdv.Columns.Add(New DataColumn("Item Total *"))
        dtAdv.Columns.Add(New DataColumn("Batch Name"))
        dtAdv.Columns.Add(New DataColumn("Batch Expiry Dt"))
        dtAdv.Columns.Add(New DataColumn("Warranty Dt"))

    End Sub
#End Region

    Public Function temp()
        Return 0
    End Function


End Module
