// Stand-in for the CommunityToolkit.Maui package, which the registry does not serve: the animation
// behavior that LoginPage's button uses, its base animation, the toolkit's XAML namespace and the
// builder call that MauiProgram makes. Only the members the app calls.
using System.Reflection;

[assembly: XmlnsDefinition("http://schemas.microsoft.com/dotnet/2022/maui/toolkit", "CommunityToolkit.Maui.Behaviors")]
[assembly: XmlnsDefinition("http://schemas.microsoft.com/dotnet/2022/maui/toolkit", "CommunityToolkit.Maui.Animations")]

namespace CommunityToolkit.Maui
{
    public static class AppBuilderExtensions
    {
        public static MauiAppBuilder UseMauiCommunityToolkit(this MauiAppBuilder builder) => builder;
    }
}

namespace CommunityToolkit.Maui.Animations
{
    public abstract class BaseAnimation
    {
        public uint Length { get; set; } = 250;

        public Easing Easing { get; set; } = Easing.Linear;

        public abstract Task Animate(VisualElement view, CancellationToken token = default);
    }
}

namespace CommunityToolkit.Maui.Behaviors
{
    using CommunityToolkit.Maui.Animations;

    /// <summary>Runs AnimationType on the attached element whenever its event EventName is raised.</summary>
    public class AnimationBehavior : Behavior<VisualElement>
    {
        static readonly MethodInfo onEvent = typeof(AnimationBehavior).GetMethod(nameof(OnEvent), BindingFlags.NonPublic | BindingFlags.Instance)!;

        VisualElement? view;
        EventInfo? eventInfo;
        Delegate? handler;

        public string? EventName { get; set; }

        public BaseAnimation? AnimationType { get; set; }

        protected override void OnAttachedTo(VisualElement bindable)
        {
            base.OnAttachedTo(bindable);
            view = bindable;
            if (string.IsNullOrEmpty(EventName))
                return;
            eventInfo = bindable.GetType().GetEvent(EventName)
                ?? throw new ArgumentException($"{bindable.GetType().Name} has no event {EventName}.");
            handler = Delegate.CreateDelegate(eventInfo.EventHandlerType!, this, onEvent);
            eventInfo.AddEventHandler(bindable, handler);
        }

        protected override void OnDetachingFrom(VisualElement bindable)
        {
            if (eventInfo is not null && handler is not null)
                eventInfo.RemoveEventHandler(bindable, handler);
            view = null;
            base.OnDetachingFrom(bindable);
        }

        async void OnEvent(object? sender, EventArgs e)
        {
            if (view is not null && AnimationType is not null)
                await AnimationType.Animate(view);
        }
    }
}
