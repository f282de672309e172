using System;
using System.Collections.Generic;
using Vortice.Direct3D11;

namespace BradeZo.UiInterop;

/// <summary>
/// The still-render subsystem the UI needs: enough to drive a render, fine-tune the tone,
/// and write the result.
/// </summary>
public interface IStillRenderer
{
    bool RenderAvailable { get; }
    /// <summary>
    /// Callers may omit keepView and stopAt, which then default to false and zero.
    /// </summary>
    void StartRender(RenderSettings settings, bool keepView = false, int stopAt = 0);
    /// <summary>
    /// Unlike StartRender, this has no default, so every caller must pass its own stopAt.
    /// </summary>
    void ContinueRender(int stopAt);
    void StopRender();
    void CloseRender();
    bool RenderShown { get; }
    ID3D11ShaderResourceView? RenderImage { get; }
    bool RenderRunning { get; }
    int RenderSamples { get; }
    double RenderSeconds { get; }
    RenderSettings RenderSettings { get; }
    void SetRenderTone(float exposure, bool filmic);
    void SetRenderGrade(float contrast, float saturation, float vignette);
    void SetRenderDenoise(float strength);
    void SetRenderLook(RenderSettings look);
    void SaveRender(string path);

    float SceneLowest { get; }

    /// <summary>
    /// Frames are taken in list order at the given rate, and progress receives float values while
    /// the video is built.
    /// </summary>
    void BuildVideo(IReadOnlyList<string> frames, int framesPerSecond, string path, Action<float> progress);
}
