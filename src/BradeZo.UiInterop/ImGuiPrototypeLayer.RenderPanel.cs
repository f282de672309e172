/*
 * Draws the Render window: a settings column on the left and the finished or in-progress picture
 * on the right, with a helper that picks the scene object nearest a screen point. Each frame,
 * RenderPanel copies the stored RenderSettings into locals, lets ImGui widgets edit them, then
 * builds a new record with a `with` expression and stores it in _renderSettings. When that record
 * differs from the old one and a picture is on screen, the renderer gets the new look at once.
 * Buttons start, stop, save or close stills and animations. _animationStage gates which controls
 * show: 0 is idle, 1 renders frames, and 2 builds the video.
 */
using System.Numerics;
using System.Text.Json;
using Hexa.NET.ImGui;
using Hexa.NET.ImGuizmo;
using Vortice.Direct3D11;

namespace BradeZo.UiInterop;

public sealed partial class ImGuiPrototypeLayer : IDisposable
{
    /// <summary>
    /// Runs once per UI frame while the layer draws. It closes any shown picture when the panel has
    /// been shut, and it reads frame.SceneObjects for the camera list, the light count and the lens
    /// section.
    /// </summary>
    private void RenderPanel(EditorFrame frame)
    {
        // Drag widget for one float setting, with a fixed width and range. The widget alone does
        // not stop a typed value from going past the bounds, so the result is clamped here. A NaN
        // or infinity falls back to the lower bound. For example, typing 150 into the 0..100 sun
        // strength returns 100.
        float Number(string label, float value, float speed, float least, float most, string format)
        {
            ImGui.SetNextItemWidth(130f);
            ImGui.DragFloat(label, ref value, speed, least, most, format);
            // Math.Clamp passes NaN through unchanged, so non-finite input has to be caught before
            // the clamp.
            if (!float.IsFinite(value))
                return least;
            return Math.Clamp(value, least, most);
        }

        // Called before the open check, so an animation in progress keeps advancing even while the
        // Render window is shut.
        AdvanceAnimationRender();
        IStillRenderer? renderer = StillRenderer;
        if (!_renderOpen)
        {
            // A closed panel drops the shown picture, but not while an animation is rendering or
            // building its video.
            if (renderer != null && renderer.RenderShown && _animationStage == 0)
                renderer.CloseRender();
            return;
        }

        // FirstUseEver only places and sizes the window on its first appearance, so the user's
        // later moves and resizes are kept.
        ImGui.SetNextWindowPos(Viewport.Origin + new Vector2(12f, 12f), ImGuiCond.FirstUseEver);
        // Width is the viewport less a 24 px margin, held between 560 and 1000. An 800 px viewport
        // gives 776, a 500 px one gives 560, and a 1600 px one gives 1000. Height follows the same
        // rule between 420 and 640.
        ImGui.SetNextWindowSize(new Vector2(
            MathF.Min(1000f, MathF.Max(560f, Viewport.Size.X - 24f)),
            MathF.Min(640f, MathF.Max(420f, Viewport.Size.Y - 24f))), ImGuiCond.FirstUseEver);
        // ImGui.End must be called even when Begin returns false, so the collapsed or hidden case
        // still ends the window before returning.
        if (!ImGui.Begin("Render", ref _renderOpen, ImGuiWindowFlags.NoCollapse | ImGuiWindowFlags.NoSavedSettings))
        {
            ImGui.End();
            return;
        }
        // With no renderer, or one that cannot render, only a notice is drawn and no settings are
        // edited.
        if (renderer == null || !renderer.RenderAvailable)
        {
            ImGui.TextWrapped("The still renderer needs a graphics card; this view is drawn in software.");
            ImGui.End();
            return;
        }

        // The settings column has a fixed width and the full height; RenderPicture fills the rest
        // of the row after SameLine.
        ImGui.BeginChild("##rendersettings", new Vector2(SettingsWidth, 0f));
        // While a still renders or an animation runs, the scene-shaping sections are disabled. The
        // Tone and Bloom sections come after EndDisabled and stay live.
        bool busy = renderer.RenderRunning || _animationStage != 0;
        // ImGui widgets edit through ref parameters, so every field is copied to a local.
        // `settings` stays as the unchanged original, so it can be compared with the rebuilt
        // record below.
        RenderSettings settings = _renderSettings;
        int width = settings.Width;
        int height = settings.Height;
        int samples = settings.Samples;
        int bounces = settings.Bounces;
        int floor = settings.Floor;
        float sunAzimuth = settings.SunAzimuth;
        float sunElevation = settings.SunElevation;
        float sunStrength = settings.SunStrength;
        float sunSize = settings.SunSize;
        float skyStrength = settings.SkyStrength;
        float floorHeight = settings.FloorHeight;
        float floorRoughness = settings.FloorRoughness;
        float aperture = settings.Aperture;
        float focusDistance = settings.FocusDistance;
        float exposure = settings.Exposure;
        Vector3 floorColor = settings.FloorColor;
        int background = settings.Background;
        Vector3 backgroundColor = settings.BackgroundColor;
        bool clay = settings.Clay;
        float motionBlur = settings.MotionBlur;
        float contrast = settings.Contrast;
        float saturation = settings.Saturation;
        float vignette = settings.Vignette;
        float environmentStrength = settings.EnvironmentStrength;
        float environmentRotation = settings.EnvironmentRotation;
        float denoise = settings.Denoise;
        string environment = settings.Environment;
        // The combo folds two fields into one index: 0 means Filmic is off, and 1 and up means
        // Filmic with ToneCurve equal to the index less one. Filmic with ToneCurve 1 shows as
        // index 2.
        int toneCurve = settings.Filmic ? 1 + settings.ToneCurve : 0;
        float bloom = settings.Bloom;
        float bloomThreshold = settings.BloomThreshold;
        float bloomSize = settings.BloomSize;
        float temperature = settings.Temperature;
        float tint = settings.Tint;
        float chromaticAberration = settings.ChromaticAberration;
        float sharpen = settings.Sharpen;
        float grain = settings.Grain;
        float pixelFilter = settings.PixelFilter;
        bool environmentSampling = settings.EnvironmentSampling;
        int apertureBlades = settings.ApertureBlades;
        int glareRays = settings.GlareRays;
        float apertureRotation = settings.ApertureRotation;
        float catsEye = settings.CatsEye;
        float anamorphic = settings.Anamorphic;
        float glare = settings.Glare;
        float glareLength = settings.GlareLength;
        float lensDirt = settings.LensDirt;

        // A value left in _pendingEnvironment replaces the environment path on one frame only,
        // then is cleared so it does not override later edits.
        string? pending = _pendingEnvironment;
        if (pending != null)
        {
            environment = pending;
            _pendingEnvironment = null;
        }

        // Scene objects of kind 3 are cameras; every other one is a light.
        Guid camera = settings.Camera;
        // Looks up the stored camera among the scene's cameras. If it is no longer there, the
        // choice falls back to Guid.Empty, which the combo treats as the editing view.
        EditorSceneObject? cameraObject = null;
        foreach (EditorSceneObject sceneObject in frame.SceneObjects)
        {
            if (sceneObject.Kind == EditorObjectKind.Camera && sceneObject.Id == camera)
                cameraObject = sceneObject;
        }
        if (cameraObject is null)
            camera = Guid.Empty;
        // Counts every object that is not a camera; the count feeds the light summary line in the
        // Light section.
        int lightCount = 0;
        foreach (EditorSceneObject sceneObject in frame.SceneObjects)
        {
            if (sceneObject.Kind != EditorObjectKind.Camera)
                lightCount++;
        }

        // Everything up to EndDisabled is greyed out while busy, so the scene, size, lens and
        // bokeh cannot change mid-render.
        ImGui.BeginDisabled(busy);
        if (ImGui.CollapsingHeader("Picture", ImGuiTreeNodeFlags.DefaultOpen))
        {
            ImGui.SetNextItemWidth(130f);
            if (ImGui.BeginCombo("Camera", cameraObject?.Name ?? "The view"))
            {
                if (ImGui.Selectable("The view", camera == Guid.Empty))
                    camera = Guid.Empty;
                foreach (EditorSceneObject sceneObject in frame.SceneObjects)
                {
                    if (sceneObject.Kind != EditorObjectKind.Camera)
                        continue;
                    // Camera names can repeat, so the Guid's hash gives each Selectable its own ID
                    // scope.
                    ImGui.PushID(sceneObject.Id.GetHashCode());
                    if (ImGui.Selectable(sceneObject.Name, sceneObject.Id == camera))
                        camera = sceneObject.Id;
                    ImGui.PopID();
                }
                ImGui.EndCombo();
            }
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("The editing view as it stands, or a camera of the scene (Add > Camera) with its own field of view and lens. A keyed camera moves through a rendered animation.");

            ImGui.SetNextItemWidth(130f);
            if (ImGui.BeginCombo("Size", RenderSizes[_renderSize].Label))
            {
                for (int index = 0; index < RenderSizes.Length; index++)
                {
                    if (ImGui.Selectable(RenderSizes[index].Label, index == _renderSize))
                        _renderSize = index;
                }
                ImGui.EndCombo();
            }
            // A negative preset width marks the entry whose size is typed by hand; only that entry
            // shows the Width and Height drags.
            if (RenderSizes[_renderSize].Width < 0)
            {
                ImGui.SetNextItemWidth(130f);
                // DragInt bounds do not stop values typed by hand, so width, height, samples and
                // bounces are clamped again when the record is rebuilt.
                ImGui.DragInt("Width", ref width, 4f, 16, 8192);
                ImGui.SetNextItemWidth(130f);
                ImGui.DragInt("Height", ref height, 4f, 16, 8192);
            }

            ImGui.SetNextItemWidth(130f);
            ImGui.DragInt("Samples", ref samples, 4f, 1, 65536);
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("Light paths followed from each pixel. More of them, less grain: 64 for a look, 256 to 1024 for a finished picture.");
            ImGui.SetNextItemWidth(130f);
            ImGui.SliderInt("Bounces", ref bounces, 0, 12);
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("Times light may bounce between surfaces. More fills corners and hollows with light, and takes longer.");
            // Number returns the clamped value, so its result is assigned back rather than edited
            // through a ref.
            pixelFilter = Number("Pixel filter", pixelFilter, 0.01f, 0f, 4f, "%.2f px");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("How each pixel's samples are spread: 1.5 gives smooth edges without softening; 0 is a hard box (crisper but with stair steps); above 2 softens.");
            ImGui.Checkbox("Clay", ref clay);
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("Every surface as plain matt clay: the shapes and the light, without the materials.");
            motionBlur = Number("Motion blur", motionBlur, 0.01f, 0f, 1f, "%.2f");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("For a rendered animation: the share of a frame's time the shutter is open (0.5 is a film camera's). What moves in that time, the camera too, is blurred along its way. Each frame's samples are spread over up to 8 moments.");
        }

        if (ImGui.CollapsingHeader("Light", ImGuiTreeNodeFlags.DefaultOpen))
        {
            sunAzimuth = Number("Sun direction", sunAzimuth, 1f, -360f, 360f, "%.0f deg");
            sunElevation = Number("Sun height", sunElevation, 0.5f, 0f, 90f, "%.0f deg");
            sunStrength = Number("Sun strength", sunStrength, 0.05f, 0f, 100f, "%.2f");
            sunSize = Number("Sun softness", sunSize, 0.1f, 0f, 60f, "%.1f deg");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("The sun's width across. A wider sun casts softer shadows.");
            skyStrength = Number("Sky strength", skyStrength, 0.02f, 0f, 100f, "%.2f");

            ImGui.TextUnformatted(environment.Length == 0
                ? "Surroundings: the built-in sky"
                : "Surroundings: " + Path.GetFileName(environment));
            if (environment.Length > 0 && ImGui.IsItemHovered())
                ImGui.SetTooltip(environment);
            if (ImGui.Button("Choose HDRI..."))
                TryAction(ChooseEnvironment);
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("A picture of the surroundings wrapped once round the scene (a Radiance .hdr file, or an ordinary picture) that lights it in place of the sky and shows in reflections.");
            if (environment.Length > 0)
            {
                ImGui.SameLine();
                if (ImGui.Button("Built-in sky"))
                    environment = "";
                environmentStrength = Number("HDRI strength", environmentStrength, 0.02f, 0f, 100f, "%.2f");
                environmentRotation = Number("HDRI turn", environmentRotation, 1f, -360f, 360f, "%.0f deg");
                ImGui.Checkbox("Aim at bright places", ref environmentSampling);
                if (ImGui.IsItemHovered())
                    ImGui.SetTooltip("Sends light paths towards the bright parts of the HDRI (a sun, windows, lamps) instead of finding them by chance: far less grain and sharp shadows from an HDRI sun.");
            }

            ImGui.SetNextItemWidth(130f);
            // The combo index maps to Background: 0 is the sky or HDRI, 1 is a flat colour, and 2
            // is transparent. The index is clamped to 0..2 on rebuild.
            ImGui.Combo("Background", ref background, "Sky or HDRI\0Colour\0Transparent\0");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("What the camera sees behind the scene. The sky lights the scene either way. Transparent leaves it out of the saved picture (PNG or TIFF), to lay over another.");
            // The colour picker appears only for the flat-colour background, but BackgroundColor
            // is still stored when another mode is chosen.
            if (background == 1)
            {
                ImGui.SetNextItemWidth(130f);
                ImGui.ColorEdit3("Background colour", ref backgroundColor);
            }

            // The text adjusts to the count: zero suggests adding lights, one uses the singular,
            // and larger counts are inserted into the message.
            string lights = lightCount switch
            {
                0 => "No lights in the scene: Add > Point, Spot or Sun light.",
                1 => "1 light in the scene.",
                _ => $"{lightCount} lights in the scene.",
            };
            ImGui.TextDisabled(lights);
            if (lightCount > 0 && ImGui.IsItemHovered())
                ImGui.SetTooltip("Set the sun strength to zero to light the scene with its own lights and the sky alone. Lighting > Scene lights shows them in the editing view.");
        }

        if (ImGui.CollapsingHeader("Floor", ImGuiTreeNodeFlags.DefaultOpen))
        {
            ImGui.SetNextItemWidth(130f);
            ImGui.Combo("Floor##mode", ref floor, "None\0At a height\0Under the model\0");
            // The height field only matters for mode 1; mode 2 shows colour and roughness but no
            // height, and mode 0 shows neither.
            if (floor == 1)
                floorHeight = Number("Floor height", floorHeight, 0.01f, -100000f, 100000f, "%.3f");
            if (floor != 0)
            {
                ImGui.SetNextItemWidth(130f);
                ImGui.ColorEdit3("Floor colour", ref floorColor);
                floorRoughness = Number("Floor roughness", floorRoughness, 0.01f, 0f, 1f, "%.2f");
            }
        }

        // When a scene camera is chosen, its own lens applies, so the Lens section is replaced by
        // a note and aperture and focus keep their stored values.
        if (cameraObject is not null)
        {
            ImGui.TextDisabled("Lens: that of '" + cameraObject.Name + "'.");
        }
        else if (ImGui.CollapsingHeader("Lens"))
        {
            aperture = Number("Lens radius", aperture, 0.001f, 0f, 1000f, "%.3f");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("Zero keeps everything sharp. A wider lens blurs what is nearer or further than the focus distance.");
            focusDistance = Number("Focus distance", focusDistance, 0.01f, 0f, 100000f, "%.3f");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("Zero focuses on the point the view turns about.");
        }

        if (ImGui.CollapsingHeader("Bokeh"))
        {
            ImGui.SetNextItemWidth(130f);
            // Slider values 0 to 2 display as "round" and are stored as 0 on rebuild. A blade
            // count of 2 thus becomes 0, and only 3 to 12 make a polygon.
            ImGui.SliderInt("Blades", ref apertureBlades, 0, 12, apertureBlades < 3 ? "round" : "%d");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("The shape out-of-focus highlights take: round, or a polygon of 3 to 12 straight aperture blades. Needs a lens radius above zero.");
            apertureRotation = Number("Blade turn", apertureRotation, 1f, -360f, 360f, "%.0f deg");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("Turns the blade shape, and the glare's star with it.");
            catsEye = Number("Cat's-eye", catsEye, 0.005f, 0f, 1f, "%.2f");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("Out-of-focus highlights towards the corners are cut to a cat's-eye shape, as a real lens's rim cuts them.");
            anamorphic = Number("Anamorphic", anamorphic, 0.005f, 0f, 1f, "%.2f");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("Squeezes out-of-focus highlights into the tall ovals of an anamorphic film lens.");
        }
        // Closes the busy block; Tone and Bloom below stay editable while rendering, and their
        // changes reach the renderer through SetRenderLook.
        ImGui.EndDisabled();

        if (ImGui.CollapsingHeader("Tone", ImGuiTreeNodeFlags.DefaultOpen))
        {
            exposure = Number("Exposure", exposure, 0.01f, 0.01f, 100f, "%.2f");
            ImGui.SetNextItemWidth(130f);
            // Combo indices are 0 None, 1 ACES, 2 AgX and 3 Neutral. On rebuild, picking None
            // leaves ToneCurve as it was, so switching back restores the earlier curve.
            ImGui.Combo("Tone curve", ref toneCurve, "None\0Film (ACES)\0AgX\0Neutral\0");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("How light brighter than white fits the picture. AgX keeps bright colours from shifting hue (a red light goes to white, not orange). Neutral keeps material colours as they are, for product shots. Film is punchier.");
            temperature = Number("Temperature", temperature, 0.005f, -1f, 1f, "%.2f");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("White balance: above zero warmer, below cooler.");
            tint = Number("Tint", tint, 0.005f, -1f, 1f, "%.2f");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("White balance: above zero more magenta, below greener.");
            contrast = Number("Contrast", contrast, 0.005f, 0.2f, 3f, "%.2f");
            saturation = Number("Saturation", saturation, 0.005f, 0f, 3f, "%.2f");
            denoise = Number("Denoise", denoise, 0.005f, 0f, 1f, "%.2f");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("Smooths the grain out of the picture along its surfaces, keeping edges and textures. Zero is off; about 0.5 cleans a picture of 32 to 64 samples. Reflections and glass are smoothed too, so use less where those matter.");
            vignette = Number("Vignette", vignette, 0.005f, 0f, 1f, "%.2f");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("Darkens the corners of the picture.");
        }

        if (ImGui.CollapsingHeader("Bloom and film", ImGuiTreeNodeFlags.DefaultOpen))
        {
            bloom = Number("Bloom", bloom, 0.005f, 0f, 4f, "%.2f");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("A glow round bright places, as a camera lens gives: lamps, highlights, sun on glass. Zero is off; 0.1 to 0.3 is subtle.");
            glare = Number("Glare", glare, 0.005f, 0f, 4f, "%.2f");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("Star-shaped streaks from the brightest highlights, as the blades of a stopped-down lens give. Zero is off.");
            // Glare points and length have no visible effect while glare is zero, so they are
            // greyed out until glare is above zero.
            ImGui.BeginDisabled(glare <= 0f);
            ImGui.SetNextItemWidth(130f);
            ImGui.SliderInt("Glare points", ref glareRays, 2, 16);
            glareLength = Number("Glare length", glareLength, 0.005f, 0f, 1f, "%.2f");
            ImGui.EndDisabled();
            lensDirt = Number("Lens dirt", lensDirt, 0.005f, 0f, 4f, "%.2f");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("Dust and smudges on the lens that light up round bright places in the picture. Zero is off.");
            // Threshold and size serve bloom, glare and lens dirt alike, so they are disabled only
            // when all three are zero.
            ImGui.BeginDisabled(bloom <= 0f && glare <= 0f && lensDirt <= 0f);
            bloomThreshold = Number("Bloom threshold", bloomThreshold, 0.01f, 0f, 100f, "%.2f");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("How bright a place must be (after the exposure) to glow, streak or light the lens dirt. 1 is white; 0 lets everything glow a little, a soft dreamy look.");
            bloomSize = Number("Bloom size", bloomSize, 0.005f, 0f, 1f, "%.2f");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("How far the glow spreads.");
            ImGui.EndDisabled();
            sharpen = Number("Sharpen", sharpen, 0.005f, 0f, 1f, "%.2f");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("Crisper detail, useful after denoising. Works on brightness ratios, so bright edges get no dark rims.");
            chromaticAberration = Number("Colour fringes", chromaticAberration, 0.005f, 0f, 1f, "%.2f");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("Red and blue edges towards the corners, as a real lens has (chromatic aberration).");
            grain = Number("Film grain", grain, 0.005f, 0f, 1f, "%.2f");
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("Grain in the middle tones, as film has. Each frame of an animation gets its own.");
        }

        // Rebuilds the settings as a new record. Floats are already clamped by Number, so only
        // ints and colours are clamped here, and the colour channels are held to 0..1.
        _renderSettings = settings with
        {
            Width = Math.Clamp(width, 16, 8192),
            Height = Math.Clamp(height, 16, 8192),
            Samples = Math.Clamp(samples, 1, 65536),
            Bounces = Math.Clamp(bounces, 0, 12),
            SunAzimuth = sunAzimuth,
            SunElevation = sunElevation,
            SunStrength = sunStrength,
            SunSize = sunSize,
            SkyStrength = skyStrength,
            Floor = Math.Clamp(floor, 0, 2),
            FloorHeight = floorHeight,
            FloorColor = Vector3.Clamp(floorColor, Vector3.Zero, Vector3.One),
            FloorRoughness = floorRoughness,
            Aperture = aperture,
            FocusDistance = focusDistance,
            Exposure = exposure,
            Filmic = toneCurve > 0,
            ToneCurve = toneCurve > 0 ? toneCurve - 1 : settings.ToneCurve,
            Bloom = bloom,
            BloomThreshold = bloomThreshold,
            BloomSize = bloomSize,
            Temperature = temperature,
            Tint = tint,
            ApertureBlades = apertureBlades < 3 ? 0 : apertureBlades,
            ApertureRotation = apertureRotation,
            CatsEye = catsEye,
            Anamorphic = anamorphic,
            Glare = glare,
            GlareRays = glareRays,
            GlareLength = glareLength,
            LensDirt = lensDirt,
            ChromaticAberration = chromaticAberration,
            Sharpen = sharpen,
            Grain = grain,
            PixelFilter = pixelFilter,
            EnvironmentSampling = environmentSampling,
            Environment = environment,
            EnvironmentStrength = environmentStrength,
            EnvironmentRotation = environmentRotation,
            Denoise = denoise,
            Camera = camera,
            Background = Math.Clamp(background, 0, 2),
            BackgroundColor = Vector3.Clamp(backgroundColor, Vector3.Zero, Vector3.One),
            Clay = clay,
            MotionBlur = motionBlur,
            Contrast = contrast,
            Saturation = saturation,
            Vignette = vignette,
        };
        // The record is compared by value, so the renderer gets a new look only when some field
        // really changed and a picture is showing.
        if (renderer.RenderShown && _renderSettings != settings)
            renderer.SetRenderLook(_renderSettings);

        ImGui.Separator();
        // Start buttons appear only when idle and not rendering; during a still render the same
        // spot shows Stop.
        if (_animationStage == 0)
        {
            if (!renderer.RenderRunning)
            {
                if (ImGui.Button("Render still"))
                {
                    _renderMessage = "";
                    TryAction(() => RenderStill(frame, renderer));
                }
                ImGui.SameLine();
                if (ImGui.Button("Render animation..."))
                    TryAction(() => RequestAnimationRender(frame, renderer));
                if (ImGui.IsItemHovered())
                {
                    // Frame count is the timeline length times fps, rounded, and at least 1. For
                    // example, 2.5 s at 24 fps gives 60 frames.
                    int frames = Math.Max(1, (int)MathF.Round(frame.TimelineLength * frame.TimelineFps));
                    ImGui.SetTooltip($"Every frame of the timeline ({frames} at {frame.TimelineFps} a second) as a picture file, then an MP4 video of them.");
                }
            }
            else if (ImGui.Button("Stop"))
            {
                // Stops the still render in progress.
                renderer.StopRender();
            }

            if (renderer.RenderShown)
            {
                // Saving needs at least one finished sample, so an image exists to write.
                ImGui.BeginDisabled(renderer.RenderSamples < 1);
                if (ImGui.Button("Save picture..."))
                    TryAction(() => SaveRenderPicture(renderer));
                ImGui.EndDisabled();
                ImGui.SameLine();
                if (ImGui.Button("Close picture"))
                    renderer.CloseRender();
                if (ImGui.IsItemHovered())
                    ImGui.SetTooltip("Stops rendering and clears the picture.");
            }
        }
        else if (_animationStage == 1 && ImGui.Button("Stop animation"))
        {
            CancelAnimationRender();
        }

        // Animation progress is whole frames done plus the share of samples the current frame has
        // reached. Frame index 3 of 10 at 128 of 256 samples gives (3 + 0.5) / 10 = 0.35.
        if (_animationStage == 1)
        {
            // The sample count is capped at the target, so a frame that overshoots adds at most
            // one whole frame.
            float frameShare = (float)Math.Min(renderer.RenderSamples, _animationSettings.Samples) / _animationSettings.Samples;
            // The label shows the frame index plus one, capped at the total, so it never reads
            // past the last frame once every frame is done.
            ImGui.ProgressBar((_animationFrame + frameShare) / _animationFrames, new Vector2(-1f, 0f),
                $"Frame {Math.Min(_animationFrame + 1, _animationFrames)} of {_animationFrames}");
        }
        else if (_animationStage == 2)
        {
            // During the video stage, the bar shows _videoProgress instead of frame counts.
            ImGui.ProgressBar(_videoProgress, new Vector2(-1f, 0f), "Building the video");
        }
        else if (renderer.RenderShown)
        {
            // Uses the settings the shown picture was rendered with, not the ones being edited, so
            // the counts and size match the picture.
            RenderSettings? shown = renderer.RenderSettings;
            if (shown is not null)
            {
                ImGui.ProgressBar((float)Math.Min(renderer.RenderSamples, shown.Samples) / shown.Samples, new Vector2(-1f, 0f),
                    $"{renderer.RenderSamples} of {shown.Samples} samples");
                // Still rendering shows no suffix. Once stopped, reaching the sample target reads
                // as done; anything short of it reads as stopped.
                string state = renderer.RenderRunning ? "" : renderer.RenderSamples >= shown.Samples ? ", done" : ", stopped";
                ImGui.TextDisabled($"{shown.Width} x {shown.Height}, {renderer.RenderSeconds:0.0} s" + state);
            }
        }

        if (_renderMessage.Length > 0)
            ImGui.TextWrapped(_renderMessage);
        ImGui.TextDisabled(cameraObject is null
            ? "The picture is of the view as it stands when rendering starts."
            : "The picture is taken from '" + cameraObject.Name + "'.");
        ImGui.EndChild();

        ImGui.SameLine();
        RenderPicture(renderer);
        ImGui.End();
    }

    /// <summary>
    /// Fits the renderer's current image into the rest of the window, keeping its aspect ratio and
    /// centring it, then draws the watermark over it and adds a size tooltip.
    /// </summary>
    private unsafe void RenderPicture(IStillRenderer renderer)
    {
        ImGui.BeginChild("##renderpicture", Vector2.Zero, ImGuiChildFlags.Borders);
        ID3D11ShaderResourceView? image = renderer.RenderImage;
        RenderSettings? settings = renderer.RenderSettings;
        Vector2 available = ImGui.GetContentRegionAvail();
        // Falls back to a hint when there is no image or settings yet, or when the area is under 8
        // px either way.
        if (image is null || settings is null || available.X < 8f || available.Y < 8f)
        {
            ImGui.TextDisabled("Render a still to see it here.");
            ImGui.EndChild();
            return;
        }

        // The fitting scale is the smaller of the two axis ratios. A 1920 x 1080 picture in a 960
        // x 600 area gets min(0.5, 0.556) = 0.5, so it shows at 960 x 540.
        float scale = MathF.Min(available.X / settings.Width, available.Y / settings.Height);
        // The 0.01 floor keeps the drawn size above zero. The tooltip still reports the unfloored
        // scale.
        Vector2 size = new Vector2(settings.Width, settings.Height) * MathF.Max(scale, 0.01f);
        // Offsets the cursor by half the free space. In the example above that is (0, 30), which
        // centres the 540 px tall picture in 600 px.
        ImGui.SetCursorPos(ImGui.GetCursorPos() + (available - size) * 0.5f);
        // The shader resource view goes through _renderer.UseTexture to get the texture reference
        // ImGui draws with.
        ImGui.Image(new ImTextureRef(null, _renderer.UseTexture(image)), size);
        // Uses the image item's screen rectangle, so the watermark lines up with the picture as
        // drawn.
        WatermarkPicture(ImGui.GetItemRectMin(), ImGui.GetItemRectMax());
        if (ImGui.IsItemHovered())
            ImGui.SetTooltip($"{settings.Width} x {settings.Height}, shown at {scale * 100f:0}%");
        ImGui.EndChild();
    }

    /// <summary>
    /// Returns the id of the scene object whose projected position lies closest to the screen
    /// point, within a 12 px radius, or null if none does.
    /// </summary>
    private Guid? SceneObjectAt(EditorFrame frame, Vector2 point)
    {
        Guid? found = null;
        // The limit is a squared distance: 144 is 12 px, compared against DistanceSquared without
        // a square root.
        float nearest = 144f;
        foreach (EditorSceneObject sceneObject in frame.SceneObjects)
        {
            // Objects whose position fails to project to the screen are skipped.
            if (!ProjectWorld(sceneObject.Position, out Vector2 screen))
                continue;
            float distance = Vector2.DistanceSquared(screen, point);
            // The `<=` means that of two objects at the same distance, the later one in
            // SceneObjects wins. An object 5 px away (25) beats one 10 px away (100).
            if (distance <= nearest)
            {
                nearest = distance;
                found = sceneObject.Id;
            }
        }
        // Null when nothing projected within 12 px of the point.
        return found;
    }
}
