/*
 * Holds the full set of render, camera, sky, floor and post-processing parameters as one mutable
 * record, with defaults set by the property initializers. Copy gives an independent instance for
 * editing. Checked produces a normalized instance: each float first goes through Finite, so NaN or
 * infinity falls back to that property's default, and then most values are clamped into fixed
 * ranges. Neither method changes the instance it is called on.
 */
using System;
using System.Numerics;

namespace BradeZo.UiInterop
{
    /// <summary>
    /// Being a record, instances compare by value across every property, and the with-expressions
    /// below build new instances rather than mutating this one.
    /// </summary>
    public sealed record RenderSettings
    {
        public int Width { get; set; } = 1920;
        public int Height { get; set; } = 1080;
        public int Samples { get; set; } = 256;
        public int Bounces { get; set; } = 4;
        public float SunAzimuth { get; set; } = 40f;
        public float SunElevation { get; set; } = 50f;
        public float SunStrength { get; set; } = 1.5f;
        public float SunSize { get; set; } = 3f;
        public float SkyStrength { get; set; } = 0.45f;
        public float Exposure { get; set; } = 1f;
        public bool Filmic { get; set; } = true;
        public int Floor { get; set; } = 2;
        public float FloorHeight { get; set; }
        public Vector3 FloorColor { get; set; } = new(0.7f, 0.7f, 0.7f);
        public float FloorRoughness { get; set; } = 0.6f;
        public float Aperture { get; set; }
        public float FocusDistance { get; set; }
        public Guid Camera { get; set; }
        public int Background { get; set; }
        public Vector3 BackgroundColor { get; set; } = new(0.08f, 0.08f, 0.09f);
        public bool Clay { get; set; }
        public float MotionBlur { get; set; }
        public float Contrast { get; set; } = 1f;
        public float Saturation { get; set; } = 1f;
        public float Vignette { get; set; }
        public string Environment { get; set; } = "";
        public float EnvironmentStrength { get; set; } = 1f;
        public float EnvironmentRotation { get; set; }
        public float Denoise { get; set; }
        public int ToneCurve { get; set; } = 1;
        public float Bloom { get; set; }
        public float BloomThreshold { get; set; } = 1f;
        public float BloomSize { get; set; } = .5f;
        public float Temperature { get; set; }
        public float Tint { get; set; }
        public float ChromaticAberration { get; set; }
        public float Sharpen { get; set; }
        public float Grain { get; set; }
        public float PixelFilter { get; set; } = 1.5f;
        public int ApertureBlades { get; set; }
        public float ApertureRotation { get; set; }
        public float CatsEye { get; set; }
        public float Anamorphic { get; set; }
        public float Glare { get; set; }
        public int GlareRays { get; set; } = 6;
        public float GlareLength { get; set; } = .5f;
        public float LensDirt { get; set; }
        public bool EnvironmentSampling { get; set; } = true;

        /// <summary>
        /// The with-expression copies every property member-wise. All members are value types or
        /// strings, so changing the copy's properties never affects the source.
        /// </summary>
        public RenderSettings Copy() => this with { };

        /// <summary>
        /// Finite runs before each clamp so that a non-finite value takes the fallback rather than
        /// a bound: Exposure = +∞ gives 1, not 1000, and SunElevation = NaN gives 50, while
        /// SunElevation = 120 gives 90. Integers need only the clamp. SunAzimuth, FloorHeight,
        /// EnvironmentRotation and ApertureRotation are made finite but not range-limited.
        /// FloorColor, Camera, Filmic, Clay and EnvironmentSampling are copied through unchanged. A
        /// null Environment becomes an empty string. ApertureBlades maps anything below 3 to 0 and
        /// caps at 12, so 2 gives 0, 5 stays 5 and 20 gives 12. Calling Checked on an already
        /// checked instance leaves every value the same.
        /// </summary>
        public RenderSettings Checked() => this with
        {
            Width = Math.Clamp(Width, 16, 8192),
            Height = Math.Clamp(Height, 16, 8192),
            Samples = Math.Clamp(Samples, 1, 65536),
            Bounces = Math.Clamp(Bounces, 0, 16),
            SunAzimuth = Finite(SunAzimuth, 40),
            SunElevation = Math.Clamp(Finite(SunElevation, 50), -90f, 90f),
            SunStrength = Math.Clamp(Finite(SunStrength, 1.5f), 0f, 1000f),
            SunSize = Math.Clamp(Finite(SunSize, 3), 0f, 90f),
            SkyStrength = Math.Clamp(Finite(SkyStrength, .45f), 0f, 1000f),
            Exposure = Math.Clamp(Finite(Exposure, 1), 0.001f, 1000f),
            Floor = Math.Clamp(Floor, 0, 2),
            FloorHeight = Finite(FloorHeight),
            FloorRoughness = Math.Clamp(Finite(FloorRoughness, .6f), 0, 1),
            Aperture = Math.Clamp(Finite(Aperture), 0, 1000),
            FocusDistance = Math.Clamp(Finite(FocusDistance), 0, 100_000),
            Environment = Environment ?? "",
            EnvironmentStrength = Math.Clamp(Finite(EnvironmentStrength, 1), 0, 1000),
            EnvironmentRotation = Finite(EnvironmentRotation),
            Denoise = Math.Clamp(Finite(Denoise), 0, 1),
            Background = Math.Clamp(Background, 0, 2),
            BackgroundColor = Vector3.Clamp(BackgroundColor, Vector3.Zero, Vector3.One),
            ToneCurve = Math.Clamp(ToneCurve, 0, 2),
            Bloom = Math.Clamp(Finite(Bloom), 0, 4),
            BloomThreshold = Math.Clamp(Finite(BloomThreshold, 1), 0, 100),
            BloomSize = Math.Clamp(Finite(BloomSize, .5f), 0, 1),
            Temperature = Math.Clamp(Finite(Temperature), -1, 1),
            Tint = Math.Clamp(Finite(Tint), -1, 1),
            ChromaticAberration = Math.Clamp(Finite(ChromaticAberration), 0, 1),
            Sharpen = Math.Clamp(Finite(Sharpen), 0, 1),
            Grain = Math.Clamp(Finite(Grain), 0, 1),
            PixelFilter = Math.Clamp(Finite(PixelFilter, 1.5f), 0, 4),
            ApertureBlades = ApertureBlades < 3 ? 0 : Math.Min(ApertureBlades, 12),
            ApertureRotation = Finite(ApertureRotation),
            CatsEye = Math.Clamp(Finite(CatsEye), 0, 1),
            Anamorphic = Math.Clamp(Finite(Anamorphic), 0, 1),
            Glare = Math.Clamp(Finite(Glare), 0, 4),
            GlareRays = Math.Clamp(GlareRays, 2, 16),
            GlareLength = Math.Clamp(Finite(GlareLength, .5f), 0, 1),
            LensDirt = Math.Clamp(Finite(LensDirt), 0, 4),
            MotionBlur = Math.Clamp(Finite(MotionBlur), 0, 1),
            Contrast = Math.Clamp(Finite(Contrast, 1), 0.2f, 3),
            Saturation = Math.Clamp(Finite(Saturation, 1), 0, 3),
            Vignette = Math.Clamp(Finite(Vignette), 0, 1)
        };

        /// <summary>
        /// The fallback defaults to 0, which matches the initial value of the properties that have
        /// no initializer. Callers pass the property's own default where it is nonzero, as with
        /// Finite(float.NaN, 1.5f) giving 1.5.
        /// </summary>
        static float Finite(float value, float fallback = 0) => float.IsFinite(value) ? value : fallback;
    }
}
