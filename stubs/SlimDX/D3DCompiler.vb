' Stand-in for SlimDX.D3DCompiler (no registry serves SlimDX): the HLSL compiler is a native Windows library, so Compile fails here as it does where d3dcompiler is missing.
Namespace SlimDX.D3DCompiler

    <Flags()> Public Enum ShaderFlags
        None = 0
    End Enum

    <Flags()> Public Enum EffectFlags
        None = 0
    End Enum

    Public Class ShaderBytecode
        Inherits ComObject
        Public Shared Function Compile(ByVal shaderSource As String, ByVal entryPoint As String, ByVal profile As String, ByVal shaderFlags As ShaderFlags, ByVal effectFlags As EffectFlags) As ShaderBytecode
            Throw New SlimDXException("D3DCompiler is not available.")
        End Function
    End Class

End Namespace
