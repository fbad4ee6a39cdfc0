''' <summary>
''' The unit's section table, read once from TableData.txt beside the program: under its heading
''' line, one row "section,offset,size,code" per section, stored at index section - 1. Without
''' rows MinSection stays above MaxSection, so every section is out of range.
''' </summary>
Module TableData
    Public ReadOnly Entries As New SectionTable(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TableData.txt"))

    Public Class SectionTable
        Public MinSection As Integer = Integer.MaxValue
        Public MaxSection As Integer = 0
        Public SectionOffsets(-1) As UInteger
        Public SectionSizes(-1) As Integer
        Public SectionCodes(-1) As Byte

        Public Sub New(path As String)
            For Each row As String In IO.File.ReadAllLines(path).Skip(1)
                Dim fields As String() = row.Split(","c)
                Dim section As Integer = fields(0)
                MinSection = Math.Min(MinSection, section)
                MaxSection = Math.Max(MaxSection, section)
                ReDim Preserve SectionOffsets(MaxSection - 1), SectionSizes(MaxSection - 1), SectionCodes(MaxSection - 1)
                SectionOffsets(section - 1) = fields(1)
                SectionSizes(section - 1) = fields(2)
                SectionCodes(section - 1) = fields(3)
            Next
        End Sub
    End Class
End Module
