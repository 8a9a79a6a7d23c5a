/*
 * Declares byte-sized instruction codes, keyword and token ids, and operator precedence levels. It
 * also declares two records: a line index paired with a double, and a node workspace over a shape
 * record.
 */
namespace SolriRo
{
    /// <summary>
    /// Numbering starts at 1, so the default value 0 matches no instruction. For example,
    /// compare_EQ_ is 6 and return_truth_ is 28, both within one byte.
    /// </summary>
    internal enum instruction : byte
    {
        push_point_dim_ = 1,
        push_linear_dim_,
        push_area_dim_,
        push_nil_,
        push_truth_,
        compare_EQ_,
        compare_GE_,
        compare_GT_,
        compare_NE_,
        compare_LE_,
        compare_LT_,
        test_nonexclusive_,
        branch_if_true_,
        branch_if_false_,
        shape_contain_,
        shape_identical_,
        shape_in_,
        shape_touch_,
        shape_cross_,
        shape_overlap_,
        shape_disjoint_,
        shape_intersect_,
        shape_relate_,
        topoform_,
        dim_,
        dim2_,
        negate_truth_,
        return_truth_
    }

    /// <summary>
    /// Members are in alphabetical order and hold 0 to 35, the same values as ANDtok through XORtok
    /// in tokid, so a keyword id and its token id are equal numbers. A new keyword must be inserted
    /// at the same position in both enums.
    /// </summary>
    internal enum kwdid
    {
        ANDkwd,
        AREAkwd,
        BOUNDARYkwd,
        CONTAINkwd,
        CONTAINSkwd,
        CROSSkwd,
        CROSSESkwd,
        DIMkwd,
        DISJOINTkwd,
        EQUALkwd,
        EQUALSkwd,
        EXTERIORkwd,
        FALSEkwd,
        G1kwd,
        G2kwd,
        IDENTICALkwd,
        INkwd,
        INSIDEkwd,
        INTERIORkwd,
        INTERSECTkwd,
        INTERSECTIONkwd,
        INTERSECTSkwd,
        LINEARkwd,
        NILkwd,
        NOTkwd,
        NULLkwd,
        ORkwd,
        OVERLAPkwd,
        OVERLAPSkwd,
        POINTkwd,
        RELATEkwd,
        TOPOFORMkwd,
        TOUCHkwd,
        TOUCHESkwd,
        TRUEkwd,
        XORkwd
    }

    /// <summary>
    /// Values rise from ORprec 1 through XORprec 2 to ANDprec 3, with HIGHESTprec 4 above all
    /// three.
    /// </summary>
    internal enum precedence_order
    {
        ORprec = 1,
        XORprec,
        ANDprec,
        HIGHESTprec
    }

    internal enum tokid : byte
    {
        ANDtok,
        AREAtok,
        BOUNDARYtok,
        CONTAINtok,
        CONTAINStok,
        CROSStok,
        CROSSEStok,
        DIMtok,
        DISJOINTtok,
        EQUALtok,
        EQUALStok,
        EXTERIORtok,
        FALSEtok,
        G1tok,
        G2tok,
        IDENTICALtok,
        INtok,
        INSIDEtok,
        INTERIORtok,
        INTERSECTtok,
        INTERSECTIONtok,
        INTERSECTStok,
        LINEARtok,
        NILtok,
        NOTtok,
        NULLtok,
        ORtok,
        OVERLAPtok,
        OVERLAPStok,
        POINTtok,
        RELATEtok,
        TOPOFORMtok,
        TOUCHtok,
        TOUCHEStok,
        TRUEtok,
        XORtok,
        /// <summary>
        /// Non-keyword tokens begin here at 36, directly after XORtok.
        /// </summary>
        LPARENtok,
        RPARENtok,
        NEtok,
        GTtok,
        LTtok,
        GTEtok,
        LTEtok,
        COMMAtok,
        PERIODtok,
        SQUOTEtok,
        DOUBLEQUOTEtok,
        G1BOUNDARYtok,
        G1INTERIORtok,
        G1EXTERIORtok,
        G2BOUNDARYtok,
        G2INTERIORtok,
        G2EXTERIORtok,
        RELATENULLtok,
        RELATETRUEtok,
        RELATEFALSEtok,
        RELATEDIM0tok,
        RELATEDIM1tok,
        RELATEDIM2tok
    }

    internal struct VECT
    {
        public LDEX ldex;
        public double vector;
    }

    internal struct VERROT_WORKSPACE
    {
        public SgShapeRecord feat;
        public int ifnode, ilnode;
        public POLYNODE[] nodebase;
    }
}
