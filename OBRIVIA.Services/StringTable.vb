Namespace Global.App.Resources
''' <summary>Google's hidden strings, declared without their text; names differing only in case are one VB name.</summary>
Friend Module StringTable
    Friend ReadOnly CASE_BA, CASE_BB, CASE_BC, CASE_BD, CASE_BE, CASE_BF, CASE_BG, CASE_BH, CASE_BI, CASE_BJ, CASE_BK, CASE_BL, CASE_BM, CASE_BN, CASE_BO, CASE_BP,
        CASE_BQ, CASE_BR, CASE_BS, CASE_BT, CASE_BU, CASE_BV, CASE_BW, CASE_BX, CASE_BY, CASE_BZ, CASE_C, CASE_CA, CASE_CB, CASE_CC, CASE_CD, CASE_CE,
        CASE_CF, CASE_CG, CASE_CH, CASE_CI, CASE_CJ, CASE_CK, CASE_CL, CASE_CM, CASE_CN, CASE_F, CASE_aA, CASE_aX, CASE_aY, CASE_aZ, CASE_i As String
End Module
End Namespace
