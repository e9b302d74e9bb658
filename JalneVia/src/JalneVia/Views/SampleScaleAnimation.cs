using CommunityToolkit.Maui.Animations;

namespace JalneVia.Views
{
    /// <summary>
    /// Presses the view: scales it down and back, each step over Length with Easing.
    /// </summary>
    public class SampleScaleAnimation : BaseAnimation
    {
        public override async Task Animate(VisualElement view, CancellationToken token = default)
        {
            await view.ScaleTo(0.9, Length, Easing);
            await view.ScaleTo(1, Length, Easing);
        }
    }
}
