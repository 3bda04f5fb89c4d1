' Lists bitrate choices in kilobits per second, each member's value matching its name, with
' BR_NONE as zero for no bitrate.
Imports System.Runtime.InteropServices

Namespace LanmeDex

    ''' <summary>
    ''' TypeIdentifier lets this enum be treated as equivalent to the same-named interop type in
    ''' other assemblies.
    ''' </summary>
    <TypeIdentifier("93245608-8604-4583-9c00-0536263150a9", "LanmeDex.BitrateConstants")>
    Public Enum BitrateConstants
        BR_350_KBPS = 350
        BR_320_KBPS = 320
        BR_256_KBPS = 256
        BR_224_KBPS = 224
        BR_192_KBPS = 192
        BR_160_KBPS = 160
        BR_128_KBPS = 128
        BR_112_KBPS = 112
        BR_96_KBPS = 96
        BR_80_KBPS = 80
        BR_64_KBPS = 64
        BR_56_KBPS = 56
        BR_48_KBPS = 48
        BR_40_KBPS = 40
        BR_32_KBPS = 32
        BR_24_KBPS = 24
        BR_16_KBPS = 16
        BR_8_KBPS = 8
        BR_NONE = 0
    End Enum

End Namespace
