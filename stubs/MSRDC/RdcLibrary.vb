' Stand-in for the COM types of Windows' Remote Differential Compression library (msrdc.dll), which exists
' only on Windows: the types the delta copy of the file I/O service uses. RdcLibrary can't compute
' signatures here: each of its calls returns E_NOTIMPL, which the callers report as a failed delta copy.

Public Enum GeneratorParametersType
    Unused = 0
    FilterMax = 1
End Enum

Public Enum RdcNeedType
    Source = 0
    Target = 1
    Seed = 2
End Enum

''' <summary>
''' Only NoError is declared here, while the Windows library's RDC_ErrorCode has further codes for
''' failures, which have no name in this enum.
''' </summary>
Public Enum RdcError
    NoError = 0
End Enum

Public Structure RdcBufferPointer
    Public size As Integer
    Public used As Integer
    Public data As IntPtr
End Structure

Public Structure RdcNeedPointer
    Public size As Integer
    Public used As Integer
    Public data As IntPtr
End Structure

Public Structure RdcNeed
    Public blockType As RdcNeedType
    Public fileOffset As Long
    Public blockLength As Long
End Structure

Public Interface IRdcFileReader
    Sub GetFileSize(ByRef fileSize As Long)
    Sub Read(ByVal offsetFileStart As Long, ByVal bytesToRead As Integer, ByRef bytesRead As Integer, ByVal buffer As IntPtr, ByRef eof As Boolean)
    Sub GetFilePosition(ByRef offsetFromStart As Long)
End Interface

Public Interface IRdcGeneratorParameters
End Interface

Public Interface IRdcGeneratorFilterMaxParameters
    Sub SetHashWindowSize(ByVal hashWindowSize As Integer)
    Sub SetHorizonSize(ByVal horizonSize As Integer)
End Interface

Public Interface IRdcGenerator
    Function Process(ByVal endOfInput As Boolean, ByRef endOfOutput As Boolean, ByRef inputBuffer As RdcBufferPointer, ByVal depth As Integer, ByVal outputBuffers As IntPtr(), ByRef errorCode As RdcError) As Integer
End Interface

Public Interface IRdcComparator
    Function Process(ByVal endOfInput As Boolean, ByRef endOfOutput As Boolean, ByRef inputBuffer As RdcBufferPointer, ByRef outputBuffer As RdcNeedPointer, ByRef errorCode As RdcError) As Integer
End Interface

Public Interface IRdcSimilarityGenerator
End Interface

Public Interface IRdcLibrary
    Function ComputeDefaultRecursionDepth(ByVal fileSize As Long, ByRef depth As Integer) As Integer
    Function CreateGeneratorParameters(ByVal parametersType As GeneratorParametersType, ByVal level As Integer, ByRef parameters As IRdcGeneratorParameters) As Integer
    Function CreateGenerator(ByVal depth As Integer, ByVal parameters As IRdcGeneratorParameters(), ByRef generator As IRdcGenerator) As Integer
    Function CreateComparator(ByVal seedSignatures As IRdcFileReader, ByVal comparatorBufferSize As Integer, ByRef comparator As IRdcComparator) As Integer
    Sub GetRDCVersion(ByRef currentVersion As Integer, ByRef minimumCompatibleAppVersion As Integer)
End Interface

Public Class RdcLibrary
    Implements IRdcLibrary

    Private Const E_NOTIMPL As Integer = &H80004001

    Public Function ComputeDefaultRecursionDepth(ByVal fileSize As Long, ByRef depth As Integer) As Integer Implements IRdcLibrary.ComputeDefaultRecursionDepth
        Return E_NOTIMPL
    End Function

    Public Function CreateGeneratorParameters(ByVal parametersType As GeneratorParametersType, ByVal level As Integer, ByRef parameters As IRdcGeneratorParameters) As Integer Implements IRdcLibrary.CreateGeneratorParameters
        Return E_NOTIMPL
    End Function

    Public Function CreateGenerator(ByVal depth As Integer, ByVal parameters As IRdcGeneratorParameters(), ByRef generator As IRdcGenerator) As Integer Implements IRdcLibrary.CreateGenerator
        Return E_NOTIMPL
    End Function

    Public Function CreateComparator(ByVal seedSignatures As IRdcFileReader, ByVal comparatorBufferSize As Integer, ByRef comparator As IRdcComparator) As Integer Implements IRdcLibrary.CreateComparator
        Return E_NOTIMPL
    End Function

    ''' <summary>
    ''' The body is empty, so both arguments keep whatever the caller passed in, whereas the Windows
    ''' library writes its current version and the oldest version it stays compatible with.
    ''' </summary>
    Public Sub GetRDCVersion(ByRef currentVersion As Integer, ByRef minimumCompatibleAppVersion As Integer) Implements IRdcLibrary.GetRDCVersion
    End Sub
End Class
