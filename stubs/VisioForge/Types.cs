// Stand-in for VisioForge.Types: the enums and event arguments that 015's PlayerForm names.
using System;

namespace VisioForge.Types
{
    public enum VFVideoRenderer { None, VideoRenderer, VMR9, EVR }

    public enum VFMediaPlayerSource { Auto, File_DS, File_FFMPEG, File_VLC, Stream }

    public enum AFMotionDetectorType { TwoFramesDifference, SimpleBackgroundModeling, CustomFrameDifference }

    public enum AFMotionProcessorType { None, MotionAreaHighlighting, MotionBorderHighlighting, GridMotionAreaProcessing, BlobCountingObjects }

    public enum VFBarcodeType { Auto, QR, DataMatrix, Code128 }

    public enum VFChromaColor { Green, Blue, Red }

    public enum VFMotionCHLColor { Red, Green, Blue, White }

    public class StopEventArgs : EventArgs
    {
    }
}
