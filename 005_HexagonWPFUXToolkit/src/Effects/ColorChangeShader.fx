// Pixel shader of ColorChangeShaderEffect, compiled to ColorChangeShader.ps (fxc /T ps_2_0 /E main).
// The registers follow the effect's PixelShaderConstantCallback indices.

sampler2D input : register(s0);

// TintColor: the colour every visible pixel takes.
float4 tintColor : register(c0);

// Internal: EffectEnabled as 1 or 0.
float effectEnabled : register(c1);

// RestoreOpacityAmount: how much of the element's own opacity the tinted pixel keeps.
float restoreOpacityAmount : register(c2);

float4 main(float2 uv : TEXCOORD) : COLOR
{
    float4 color = tex2D(input, uv);
    if (effectEnabled < 0.5) return color;

    // The input is premultiplied, so the tint is scaled by the alpha it ends with.
    float alpha = color.a * tintColor.a * restoreOpacityAmount;
    return float4(tintColor.rgb * alpha, alpha);
}
