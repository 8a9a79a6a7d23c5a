/*
 * Slides a location search panel between an open position (left margin 10) and a tucked position
 * (left margin -400) under the two-way bindable ShowTab property. When the control is disabled,
 * the panel slides further off (-440) and then collapses. Each move runs a half-second Storyboard
 * on Margin alongside fades of the drop-shadow opacity and the tab's opacity. Completion handlers
 * then pin the final shadow, opacity and blur values. Hover highlighting of the tab applies only
 * while the panel is pushed left.
 */
#region

using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media.Animation;

#endregion

namespace SELVEREN.Aspect.Desktop.Views
{
    /// <summary>
    ///   Interaction logic for LocationSearchTab.xaml
    /// </summary>
    public partial class LocationSearchTab
    {
        /// <summary>
        /// Defaults to false and binds two-way by default, so a toggle made inside the control
        /// flows back to the bound source; each change from either side runs ToggleSlideState.
        /// </summary>
        public static DependencyProperty ShowTabProperty = DependencyProperty.Register("ShowTab",
            typeof (bool), typeof (LocationSearchTab), new FrameworkPropertyMetadata(false,
                FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                OnShowTabPropertyChanged));

        public LocationSearchTab()
        {
            InitializeComponent();
            // Disabling slides the panel off and collapses it; re-enabling returns it to the open
            // margin whatever ShowTab holds.
            IsEnabledChanged += OnIsEnabledChanged;
            TabClickRegion.MouseEnter += OnMouseEnterTab;
            TabClickRegion.MouseLeave += OnMouseLeaveTab;
            // Puts the panel in the closed position at start, because ShowTab defaults to false
            // and a change callback does not run for a default value.
            AnimateTabClose();
            SearchBox.KeyDown += OnSearchKeyDown;
        }

        private void OnSearchKeyDown(object sender, KeyEventArgs e)
        {
            // Return and Enter are the same Key value in WPF, so either test alone would match;
            // the key event args go to the search command as its parameter.
            if(e.Key == Key.Return || e.Key == Key.Enter)
            {
                SearchButton.Command.Execute(e);
            }
        }

        private static void OnShowTabPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var c = d as LocationSearchTab;

            if(c != null)
            {
                c.ToggleSlideState();
            }
        }

        private void ToggleSlideState()
        {
            // When opening, focus moves to the search box and its text is selected, so typing
            // replaces the old query, and any selected result is cleared before the slide starts.
            if(ShowTab)
            {
                SearchBox.Focus();
                SearchBox.SelectAll();
                ResultsListBox.SelectedItem = null;
                AnimateTabOpen();
            }
            else
            {
                AnimateTabClose();
            }
        }

        public bool ShowTab
        {
            get { return (bool) GetValue(ShowTabProperty); }
            set { SetValue(ShowTabProperty, value); }
        }

        private void OnMouseLeaveTab(object sender, MouseEventArgs e)
        {
            // A left margin of 0 or more means the panel is slid out, so hover styling is skipped;
            // the value read here is the current animated margin.
            if(Margin.Left >= 0)
            {
                return;
            }
            // new TimeSpan(100) is 100 ticks, or 10 microseconds, so this fade to 0.4 is
            // effectively immediate.
            var animation = new DoubleAnimation(0.4, new Duration(new TimeSpan(100)));
            AnimateTabOpacity(animation);
            (Tab.Effect as System.Windows.Media.Effects.DropShadowEffect).BlurRadius = 2;
        }

        private void OnMouseEnterTab(object sender, MouseEventArgs e)
        {
            if(Margin.Left >= 0)
            {
                return;
            }
            // Hovering restores full tab opacity and widens the shadow blur from 2 to 10.
            var animation = new DoubleAnimation(1, new Duration(new TimeSpan(100)));
            (Tab.Effect as System.Windows.Media.Effects.DropShadowEffect).BlurRadius = 10;
            AnimateTabOpacity(animation);
        }

        private void OnIsEnabledChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if(IsEnabled)
            {
                AnimateVisible();
            }
            else
            {
                AnimateGone();
            }
        }

        private void AnimateGone()
        {
            // The target of -440 lies 40 units further left than the closed -400, and the control
            // is collapsed once the slide ends.
            var animation = new ThicknessAnimation(Margin, new Thickness(-440, 0, 0, 0),
                new Duration(TimeSpan.FromSeconds(.5)))
                {
                    EasingFunction = new BackEase {Amplitude = 0.3, EasingMode = EasingMode.EaseIn}
                };
            animation.Completed += OnAnimateGoneComplete;
            Animate(animation);
            FadeOutShadow(animation.Duration);
        }

        /// <summary>
        /// Fades the shadow to 0 and the tab to 0.4 over the same duration as the slide, with the
        /// same back-ease as the margin.
        /// </summary>
        private void FadeOutShadow(Duration duration)
        {
            var shadowOpacity = new DoubleAnimation(0, duration)
            {
                EasingFunction = new BackEase {Amplitude = 0.3, EasingMode = EasingMode.EaseIn}
            };
            shadowOpacity.Completed += OnShadowFadeComplete;
            AnimateShadow(shadowOpacity);

            var animation = new DoubleAnimation(.4, duration)
            {
                EasingFunction = new BackEase {Amplitude = 0.3, EasingMode = EasingMode.EaseIn}
            };
            AnimateTabOpacity(animation);
        }

        /// <summary>
        /// Runs when a close slide or a shadow fade-out ends, so one AnimateTabClose call triggers
        /// it twice, once from each animation; it pins the resting closed look.
        /// </summary>
        private void OnShadowFadeComplete(object sender, EventArgs e)
        {
            ShadowEffect.Opacity = 0;
            // A zero-duration animation is used because a value held by a Storyboard animation
            // overrides a local assignment, so only a newer animation can replace the earlier
            // fade.
            var animation = new DoubleAnimation(.4, new Duration(new TimeSpan(0)));
            AnimateTabOpacity(animation);
            (Tab.Effect as System.Windows.Media.Effects.DropShadowEffect).BlurRadius = 2;
        }

        private void FadeInShadow(Duration duration)
        {
            var shadowOpacity = new DoubleAnimation(1, duration)
            {
                EasingFunction = new BackEase {Amplitude = 0.3, EasingMode = EasingMode.EaseIn}
            };
            shadowOpacity.Completed += OnShadowFadeInComplete;
            AnimateShadow(shadowOpacity);

            var animation = new DoubleAnimation(1, duration)
            {
                EasingFunction = new BackEase {Amplitude = 0.3, EasingMode = EasingMode.EaseIn}
            };
            AnimateTabOpacity(animation);
        }

        /// <summary>
        /// Each call begins a fresh Storyboard on the Tab element's Opacity, and it takes over from
        /// any earlier animation still running on that property.
        /// </summary>
        private void AnimateTabOpacity(DoubleAnimation animation)
        {
            Storyboard.SetTarget(animation, Tab);
            Storyboard.SetTargetProperty(animation, new PropertyPath(OpacityProperty));

            new Storyboard
            {
                Children = {animation}
            }.Begin();
        }

        /// <summary>
        /// Pins the open look with full shadow and tab opacity and blur 10; it runs when the open
        /// slide ends and again when the shadow fade-in ends.
        /// </summary>
        private void OnShadowFadeInComplete(object sender, EventArgs e)
        {
            ShadowEffect.Opacity = 1;
            var animation = new DoubleAnimation(1, new Duration(new TimeSpan(0)));
            AnimateTabOpacity(animation);
            (Tab.Effect as System.Windows.Media.Effects.DropShadowEffect).BlurRadius = 10;
        }

        private void AnimateShadow(DoubleAnimation shadowOpacity)
        {
            // Targets the ShadowEffect object directly, so its Opacity is animated rather than the
            // opacity of an element.
            Storyboard.SetTarget(shadowOpacity, ShadowEffect);
            Storyboard.SetTargetProperty(shadowOpacity, new PropertyPath(System.Windows.Media.Effects.DropShadowEffect.OpacityProperty));

            new Storyboard
            {
                Children = {shadowOpacity}
            }.Begin();
        }

        private void OnAnimateGoneComplete(object sender, EventArgs e)
        {
            Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Sets Visible and slides to the open margin only; the shadow and tab opacity are left as
        /// they are.
        /// </summary>
        private void AnimateVisible()
        {
            Visibility = Visibility.Visible;
            var animation = new ThicknessAnimation(Margin, new Thickness(10, 0, 0, 0),
                new Duration(TimeSpan.FromSeconds(.5)))
                {
                    EasingFunction = new BackEase {Amplitude = 0.3, EasingMode = EasingMode.EaseIn}
                };
            Animate(animation);
        }

        private void Animate(AnimationTimeline animation)
        {
            // The From value is the Margin that the caller captured when it built the animation,
            // so a slide started mid-animation begins where the panel is now.
            Storyboard.SetTarget(animation, this);
            Storyboard.SetTargetProperty(animation, new PropertyPath(MarginProperty));

            var s = new Storyboard
            {
                Children = {animation}
            };

            s.Begin();
        }

        private void OnTabMouseUp(object sender, MouseButtonEventArgs e)
        {
            // Flipping ShowTab goes through its change callback, so a click opens or closes the
            // panel just as a binding change would.
            ShowTab = !ShowTab;
        }

        private void AnimateTabOpen()
        {
            // Visible is set first because AnimateGone may have collapsed the control.
            Visibility = Visibility.Visible;
            var animation = new ThicknessAnimation(Margin, new Thickness(10, 0, 0, 0),
                new Duration(TimeSpan.FromSeconds(.5)))
                {
                    EasingFunction = new BackEase {Amplitude = 0.3, EasingMode = EasingMode.EaseIn}
                };
            animation.Completed += OnShadowFadeInComplete;
            Animate(animation);
            FadeInShadow(animation.Duration);
        }

        private void AnimateTabClose()
        {
            Visibility = Visibility.Visible;
            // A left margin of -400 tucks the panel mostly out of view, while the shadow fade-out
            // leaves the tab dimmed to 0.4.
            var animation = new ThicknessAnimation(Margin, new Thickness(-400, 0, 0, 0),
                new Duration(TimeSpan.FromSeconds(.5)))
                {
                    EasingFunction = new BackEase {Amplitude = 0.3, EasingMode = EasingMode.EaseIn}
                };
            animation.Completed += OnShadowFadeComplete;
            Animate(animation);
            FadeOutShadow(animation.Duration);
        }
    }
}
