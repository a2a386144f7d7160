// A stand-in for the repository server's client library: its enumerations. Where the callers name
// one member under two spellings, both are members with the same value.
namespace LFSO80Lib
{
    // The numbers are the bit positions that PdfExporter80's LfAnnotationPropertyMap (enum MyType) reads.
    public enum Annotation_Type
    {
        ANNOTATION_TYPE_IMAGE_HIGHLIGHT = 0,
        Redaction = 2, ANNOTATION_TYPE_REDACTION = 2,
        Lf_Burst_Marker = 3,
        Lf_StrikeThrough = 4, ANNOTATION_TYPE_IMAGE_STRIKEOUT = 4,
        Lf_Underline = 6, ANNOTATION_TYPE_IMAGE_UNDERLINE = 6,
        Lf_Sticky_Note = 8, ANNOTATION_TYPE_SNOTE = 8,
        Lf_Attachment = 9, ANNOTATION_TYPE_ATTACHMENT = 9,
        Lf_Textbox = 10, ANNOTATION_TYPE_TEXT = 10,
        Lf_Bitmap = 11, ANNOTATION_TYPE_BITMAP = 11,
        Lf_Line = 12, ANNOTATION_TYPE_ARROW = 12,
        Lf_Rectangle = 13, ANNOTATION_TYPE_RECTANGLE = 13,
        Lf_Callout = 15, ANNOTATION_TYPE_CALLOUT = 15,
        Lf_Stamp = 16, ANNOTATION_TYPE_STAMP = 16,
        Lf_Vector = 17, ANNOTATION_TYPE_VECTOR = 17,
        ANNOTATION_TYPE_HIGHLIGHTED_VECTOR = 18
    }

    public enum Rotation_Amount { Rotation_0 = 0, Rotate_0 = 0, Rotation_90 = 1, ROTATION_90 = 1, Rotation_180 = 2, ROTATION_180 = 2, Rotation_270 = 3, ROTATION_270 = 3 }

    public enum Box_Style { Box_Rectangle = 0, BOX_STYLE_RECTANGLE = 0, Box_Rounded = 1, BOX_STYLE_ROUNDED_RECT = 1, Box_Oval = 2, BOX_STYLE_ELLIPSE = 2 }

    // Lf_Solid_1 to Lf_Solid_6 are the dash styles in the order of their dash lengths 1 to 6.
    public enum Line_Style
    {
        Lf_Solid = 0, Line_Style_Solid = 0,
        Lf_Solid_1 = 1, Line_Style_Dash = 1,
        Lf_Solid_2 = 2, Line_Style_DashDot = 2,
        Lf_Solid_3 = 3, Line_Style_DashDotDot = 3,
        Lf_Solid_4 = 4, Line_Style_Dot = 4,
        Lf_Solid_5 = 5, Line_Style_DotDot = 5,
        Lf_Solid_6 = 6, Line_Style_Small_Dot = 6,
        Lf_Cloudy = 7, Line_Style_Cloud = 7,
        Lf_Cloudy_2 = 8, Line_Style_CloudDashed = 8
    }

    public enum Line_Ending
    {
        Line_Ending_None, Line_Ending_Butt, Line_Ending_Arro_Closed, Line_Ending_Arro_Open, Line_Ending_Diamond,
        Line_Ending_Revrs_Open, Line_Ending_Circle, Line_Ending_Square, Line_Ending_Slash
    }

    public enum Feature_Right { LFFEATURERIGHT_DELETE, LFFEATURERIGHT_IMPORT, LFFEATURERIGHT_PROCESS, LFFEATURERIGHT_SCAN, LFFEATURERIGHT_SEARCH }

    // The column types and sort direction that AFWS21's ResponseObnevioSearch asks for.
    public enum Column_Type
    {
        COLUMN_TYPE_ID = 1, COLUMN_TYPE_NAME = 2, COLUMN_TYPE_TEMPLATE_NAME = 4, COLUMN_TYPE_VOLUME_NAME = 5,
        COLUMN_TYPE_CREATION_DATE = 8, COLUMN_TYPE_LAST_MODIFIED = 9, COLUMN_TYPE_PAGE_COUNT = 10,
        COLUMN_TYPE_EXTENSION = 13, COLUMN_TYPE_VOLUME_ID = 26, COLUMN_TYPE_TEMPLATE_ID = 27,
        COLUMN_TYPE_PARENT_ID = 35, COLUMN_TYPE_PATH = 36, COLUMN_TYPE_ENTRY_TYPE = 39
    }

    public enum Sort_Direction { SORT_DIRECTION_ASCENDING = 1, SORT_DIRECTION_DESCENDING = 2 }
}

namespace DocumentProcessor80
{
    public enum Document_Format { DF_JPEG = 0, Doc_Format_PNG = 1 }

    public enum Import_Page_Action { IPA_APPEND_PAGES = 0 }
}
