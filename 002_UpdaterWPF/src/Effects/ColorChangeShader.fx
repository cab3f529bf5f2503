// Pixel shader of 002's ColorChangeShaderEffect, compiled to ColorChangeShader.ps (fxc /T ps_2_0 /E main).
// This copy of the effect sets only TintColor; HighlightMouseShader.fx is shared with 005.

sampler2D input : register(s0);

// TintColor: the colour every visible pixel takes.
float4 tintColor : register(c0);

float4 main(float2 uv : TEXCOORD) : COLOR
{
    // The input is premultiplied, so the tint is scaled by the alpha it ends with.
    float alpha = tex2D(input, uv).a * tintColor.a;
    return float4(tintColor.rgb * alpha, alpha);
}
