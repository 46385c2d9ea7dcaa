' Holds a disk letter with its total and current space as serializable public fields, and renders
' them as three labelled lines.
Namespace Utility
    <Serializable()> _
    Public Class XmlHardDriveSpace
        Public diskLetter As String
        Public totalDiskSpace As ULong
        Public currentDiskSpace As ULong

        ''' <summary>
        ''' XmlSerializer needs a public parameterless constructor. The public fields are filled in
        ''' after construction.
        ''' </summary>
        Sub New()

        End Sub

        ''' <summary>
        ''' Copies the arguments unchanged with no checks, so currentDiskSpace can exceed
        ''' totalDiskSpace.
        ''' </summary>
        Sub New(ByVal _diskLetter As String, ByVal totalDiskSize As ULong, ByVal diskSize As ULong)
            diskLetter = _diskLetter
            totalDiskSpace = totalDiskSize
            currentDiskSpace = diskSize
        End Sub

        Public Overrides Function ToString() As String
            Dim output As String = ""
            output &= "Disk Letter: " & diskLetter & vbNewLine
            output &= "Total Space: " & totalDiskSpace & vbNewLine
            ' Only this last line has no trailing vbNewLine, so callers choose the separator
            ' between entries.
            output &= "Current Space: " & currentDiskSpace
            Return output
        End Function
    End Class

End Namespace
