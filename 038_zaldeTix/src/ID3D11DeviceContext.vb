' Exposes the Direct3D 11 device context to managed code as a COM import, so a native context
' object can be cast to this interface and called directly. The runtime dispatches calls by vtable
' position, not by name: InterfaceIsIUnknown reserves the first three slots for IUnknown, and each
' declared member takes the next slot in source order. Only GetDevice, Map, Unmap,
' CopySubresourceRegion and CopyResource declare parameters, and the parameterless entries hold
' the positions between them. With the five members that take parameters, a caller can copy one
' GPU resource into another, then map the destination to reach its memory and unmap it afterwards.
Imports System.Runtime.InteropServices

<ComImport, Guid("c0bfa96c-e089-44fb-8eaf-26f8796190da"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID3D11DeviceContext
    ''' <summary>
    ''' GetDevice takes slot 3. It and the three private-data entries come before the context's own
    ''' methods, so adding, deleting or reordering any entry above a called method moves that call
    ''' onto a different native function.
    ''' </summary>
    <PreserveSig>
    Sub GetDevice(ByRef ppDevice As IntPtr)

    <PreserveSig>
    Function GetPrivateData() As Integer

    <PreserveSig>
    Function SetPrivateData() As Integer

    <PreserveSig>
    Function SetPrivateDataInterface() As Integer

    <PreserveSig>
    Sub VSSetConstantBuffers()

    <PreserveSig>
    Sub PSSetShaderResources()

    <PreserveSig>
    Sub PSSetShader()

    <PreserveSig>
    Sub PSSetSamplers()

    <PreserveSig>
    Sub VSSetShader()

    <PreserveSig>
    Sub DrawIndexed()

    <PreserveSig>
    Sub Draw()

    ''' <summary>
    ''' Map sits in slot 14: GetDevice is 3, the private-data entries are 4 to 6, and the seven
    ''' shader and draw entries are 7 to 13. PreserveSig returns the HRESULT as an Integer instead
    ''' of throwing, so check for a negative value before reading pMappedResource.
    ''' </summary>
    <PreserveSig>
    Function Map(pResource As IntPtr, Subresource As UInteger, MapType As D3D11_MAP, MapFlags As UInteger, ByRef pMappedResource As D3D11_MAPPED_SUBRESOURCE) As Integer

    ''' <summary>
    ''' Pass the same resource pointer and subresource index that were given to Map; the pointer in
    ''' the mapped structure must not be used after this call.
    ''' </summary>
    <PreserveSig>
    Sub Unmap(pResource As IntPtr, Subresource As UInteger)

    <PreserveSig>
    Sub PSSetConstantBuffers()

    <PreserveSig>
    Sub IASetInputLayout()

    <PreserveSig>
    Sub IASetVertexBuffers()

    <PreserveSig>
    Sub IASetIndexBuffer()

    <PreserveSig>
    Sub DrawIndexedInstanced()

    <PreserveSig>
    Sub DrawInstanced()

    <PreserveSig>
    Sub GSSetConstantBuffers()

    <PreserveSig>
    Sub GSSetShader()

    <PreserveSig>
    Sub IASetPrimitiveTopology()

    <PreserveSig>
    Sub VSSetShaderResources()

    <PreserveSig>
    Sub VSSetSamplers()

    <PreserveSig>
    Sub Begin()

    <PreserveSig>
    Sub [End]()

    <PreserveSig>
    Function GetData() As Object

    <PreserveSig>
    Sub SetPredication()

    <PreserveSig>
    Sub GSSetShaderResources()

    <PreserveSig>
    Sub GSSetSamplers()

    <PreserveSig>
    Sub OMSetRenderTargets()

    <PreserveSig>
    Sub OMSetRenderTargetsAndUnorderedAccessViews()

    <PreserveSig>
    Sub OMSetBlendState()

    <PreserveSig>
    Sub OMSetDepthStencilState()

    <PreserveSig>
    Sub SOSetTargets()

    <PreserveSig>
    Sub DrawAuto()

    <PreserveSig>
    Sub DrawIndexedInstancedIndirect()

    <PreserveSig>
    Sub DrawInstancedIndirect()

    <PreserveSig>
    Sub Dispatch()

    <PreserveSig>
    Sub DispatchIndirect()

    <PreserveSig>
    Sub RSSetState()

    <PreserveSig>
    Sub RSSetViewports()

    <PreserveSig>
    Sub RSSetScissorRects()

    ''' <summary>
    ''' Slot 46. The destination comes first, and DstX, DstY and dstZ place the region inside it.
    ''' pSrcBox is passed by reference, so the native side gets a pointer to a box that bounds what
    ''' is read from the source subresource.
    ''' </summary>
    <PreserveSig>
    Sub CopySubresourceRegion(dst As IntPtr, DstSubresource As UInteger, DstX As UInteger, DstY As UInteger, dstZ As UInteger, src As IntPtr, SrcSubresource As UInteger, ByRef pSrcBox As D3D11_BOX)

    ''' <summary>
    ''' Slot 47 copies an entire resource. The destination comes before the source, so swapping the
    ''' arguments overwrites the source.
    ''' </summary>
    <PreserveSig>
    Sub CopyResource(dst As IntPtr, src As IntPtr)

    <PreserveSig>
    Sub UpdateSubresource()

    <PreserveSig>
    Sub CopyStructureCount()

    <PreserveSig>
    Sub ClearRenderTargetView()

    <PreserveSig>
    Sub ClearUnorderedAccessViewUint()

    <PreserveSig>
    Sub ClearUnorderedAccessViewFloat()

    <PreserveSig>
    Sub ClearDepthStencilView()

    <PreserveSig>
    Sub GenerateMips()

    <PreserveSig>
    Sub SetResourceMinLOD()

    <PreserveSig>
    Function GetResourceMinLOD() As Object

    <PreserveSig>
    Sub ResolveSubresource()

    <PreserveSig>
    Sub ExecuteCommandList()

    <PreserveSig>
    Sub HSSetShaderResources()

    <PreserveSig>
    Sub HSSetShader()

    <PreserveSig>
    Sub HSSetSamplers()

    <PreserveSig>
    Sub HSSetConstantBuffers()

    <PreserveSig>
    Sub DSSetShaderResources()

    <PreserveSig>
    Sub DSSetShader()

    <PreserveSig>
    Sub DSSetSamplers()

    <PreserveSig>
    Sub DSSetConstantBuffers()

    <PreserveSig>
    Sub CSSetShaderResources()

    <PreserveSig>
    Sub CSSetUnorderedAccessViews()

    <PreserveSig>
    Sub CSSetShader()

    <PreserveSig>
    Sub CSSetSamplers()

    <PreserveSig>
    Sub CSSetConstantBuffers()

    <PreserveSig>
    Sub VSGetConstantBuffers()

    <PreserveSig>
    Sub PSGetShaderResources()

    <PreserveSig>
    Sub PSGetShader()

    <PreserveSig>
    Sub PSGetSamplers()

    <PreserveSig>
    Sub VSGetShader()

    <PreserveSig>
    Sub PSGetConstantBuffers()

    <PreserveSig>
    Sub IAGetInputLayout()

    <PreserveSig>
    Sub IAGetVertexBuffers()

    <PreserveSig>
    Sub IAGetIndexBuffer()

    <PreserveSig>
    Sub GSGetConstantBuffers()

    <PreserveSig>
    Sub GSGetShader()

    <PreserveSig>
    Sub IAGetPrimitiveTopology()

    <PreserveSig>
    Sub VSGetShaderResources()

    <PreserveSig>
    Sub VSGetSamplers()

    <PreserveSig>
    Sub GetPredication()

    <PreserveSig>
    Sub GSGetShaderResources()

    <PreserveSig>
    Sub GSGetSamplers()

    <PreserveSig>
    Sub OMGetRenderTargets()

    <PreserveSig>
    Sub OMGetRenderTargetsAndUnorderedAccessViews()

    <PreserveSig>
    Sub OMGetBlendState()

    <PreserveSig>
    Sub OMGetDepthStencilState()

    <PreserveSig>
    Sub SOGetTargets()

    <PreserveSig>
    Sub RSGetState()

    <PreserveSig>
    Sub RSGetViewports()

    <PreserveSig>
    Sub RSGetScissorRects()

    <PreserveSig>
    Sub HSGetShaderResources()

    <PreserveSig>
    Sub HSGetShader()

    <PreserveSig>
    Sub HSGetSamplers()

    <PreserveSig>
    Sub HSGetConstantBuffers()

    <PreserveSig>
    Sub DSGetShaderResources()

    <PreserveSig>
    Sub DSGetShader()

    <PreserveSig>
    Sub DSGetSamplers()

    <PreserveSig>
    Sub DSGetConstantBuffers()

    <PreserveSig>
    Sub CSGetShaderResources()

    <PreserveSig>
    Sub CSGetUnorderedAccessViews()

    <PreserveSig>
    Sub CSGetShader()

    <PreserveSig>
    Sub CSGetSamplers()

    <PreserveSig>
    Sub CSGetConstantBuffers()

    <PreserveSig>
    Sub ClearState()

    ''' <summary>
    ''' Flush submits queued commands to the GPU without waiting for them to finish. As the last
    ''' entry, it occupies the final slot of this interface.
    ''' </summary>
    <PreserveSig>
    Sub Flush()
End Interface
