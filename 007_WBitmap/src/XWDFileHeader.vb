''' <summary>
''' Twenty-five four-byte fields give 100 bytes; declaration order is the record's field order, so
''' adding or reordering fields shifts every later value.
''' </summary>
Public Structure XWDFileHeader
    Public header_size As UInteger ' Size of the entire file header (bytes)
    Public file_version As UInteger ' XWD_FILE_VERSION
    Public pixmap_format As UInteger ' ZPixmap or XYPixmap
    Public pixmap_depth As UInteger ' Pixmap depth
    Public pixmap_width As UInteger ' Pixmap width
    Public pixmap_height As UInteger ' Pixmap height
    Public xoffset As UInteger ' Bitmap x offset
    Public byte_order As UInteger
    Public bitmap_unit As UInteger
    Public bitmap_bit_order As UInteger
    Public bitmap_pad As UInteger
    Public bits_per_pixel As UInteger
    Public bytes_per_line As UInteger
    Public visual_class As UInteger
    Public red_mask As UInteger
    Public green_mask As UInteger
    Public blue_mask As UInteger
    Public bits_per_rgb As UInteger
    Public colormap_entries As UInteger
    Public ncolors As UInteger
    Public window_width As UInteger
    Public window_height As UInteger
    Public window_x As UInteger
    Public window_y As UInteger
    Public window_bdrwidth As UInteger
End Structure ' end of XWDFileHeader
