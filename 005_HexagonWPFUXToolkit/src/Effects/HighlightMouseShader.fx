// Pixel shader of HighlightMouseShaderEffect, compiled to HighlightMouseShader.ps (fxc /T ps_2_0 /E main).
// The registers follow the effect's PixelShaderConstantCallback indices.

sampler2D input : register(s0);

// Center: the mouse position in 0..1 coordinates of the element.
float2 center : register(c0);

float4 highlightColor : register(c1);

// Radius: in the same 0..1 coordinates as Center.
float radius : register(c2);

// Brightness: 0 turns the highlight off.
float brightness : register(c3);

float4 main(float2 uv : TEXCOORD) : COLOR
{
    float4 color = tex2D(input, uv);
    if (radius <= 0) return color;

    // Full strength at the centre, fading to nothing at the radius; only where the element is drawn.
    float strength = saturate(1 - distance(uv, center) / radius) * brightness;
    color.rgb += highlightColor.rgb * strength * color.a;
    return color;
}
