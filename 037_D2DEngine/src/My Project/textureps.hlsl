// Pixel shader for D3D11Context. The constant buffer holds, in order:
// settings  = (opacity, target is straight alpha, source is straight alpha, replace mode)
// crop      = (left, top, right, bottom) edges in texture coordinates
// feather   = (left, top, right, bottom) feather widths in texture coordinates
// settings2 = (mask mode: 0 none, 1 crop to mask, 2 crop to inverted mask, unused...)
Texture2D shaderTexture : register(t0);
Texture2D maskTexture : register(t1);
SamplerState SampleType : register(s0);
SamplerState MaskSampleType : register(s1);

cbuffer PixelBuffer : register(b0)
{
    float4 settings;
    float4 crop;
    float4 feather;
    float4 settings2;
};

struct PixelInputType
{
    float4 position : SV_POSITION;
    float2 tex : TEXCOORD0;
};

float Edge(float distance, float width)
{
    if (distance < 0) return 0;
    if (width <= 0) return 1;
    return saturate(distance / width);
}

float4 TexturePixelShader(PixelInputType input) : SV_TARGET
{
    float4 color = shaderTexture.Sample(SampleType, input.tex);
    if (settings.z > 0.5) color.rgb *= color.a;

    float f = settings.x;
    f *= Edge(input.tex.x - crop.x, feather.x);
    f *= Edge(input.tex.y - crop.y, feather.y);
    f *= Edge(crop.z - input.tex.x, feather.z);
    f *= Edge(crop.w - input.tex.y, feather.w);

    if (settings2.x > 0.5)
    {
        // The mask target has the size of the compose target, so it is read per screen pixel.
        float m = maskTexture.Load(int3(input.position.xy, 0)).a;
        if (settings2.x > 1.5) m = 1 - m;
        f *= m;
    }

    color *= f;
    if (settings.y > 0.5 && color.a > 0) color.rgb /= color.a;
    return color;
}
