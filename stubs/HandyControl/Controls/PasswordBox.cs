// Stands in for HandyControl's PasswordBox (not served here). Own code written from the callers:
// WPF's PasswordBox is sealed, so this control hosts one (in PART_Host of its template) and hands on
// its Password; the inner box's KeyDown bubbles up to handlers set on this control.
using System.Windows;
using System.Windows.Controls;

namespace HandyControl.Controls
{
    [TemplatePart(Name = "PART_Host", Type = typeof(Decorator))]
    public class PasswordBox : Control
    {
        private readonly System.Windows.Controls.PasswordBox _box = new System.Windows.Controls.PasswordBox
        {
            MinHeight                = 24,
            VerticalContentAlignment = VerticalAlignment.Center
        };

        static PasswordBox() => DefaultStyleKeyProperty.OverrideMetadata(typeof(PasswordBox), new FrameworkPropertyMetadata(typeof(PasswordBox)));

        /// <summary>The typed text.</summary>
        public string Password
        {
            get => _box.Password;
            set => _box.Password = value;
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            if (_box.Parent is Decorator old) old.Child = null;
            if (GetTemplateChild("PART_Host") is Decorator host) host.Child = _box;
        }
    }
}
