// Stand-in for the toast content builder of Microsoft.Toolkit.Uwp.Notifications (served, but it
// cannot be restored for net48 here). GetContent writes the toast XML from what was set.
using System.Collections.Generic;
using System.Xml.Linq;

namespace Microsoft.Toolkit.Uwp.Notifications
{
    public class ToastContent
    {
        /// <summary>
        /// The arguments the app gets when the toast is clicked.
        /// </summary>
        public string Launch { get; set; }

        public ToastVisual Visual { get; set; }

        public string GetContent()
        {
            var zToast = new XElement("toast", Visual?.ToXml());
            if (Launch != null)
            {
                zToast.SetAttributeValue("launch", Launch);
            }

            return zToast.ToString(SaveOptions.DisableFormatting);
        }
    }

    public class ToastVisual
    {
        public ToastBindingGeneric BindingGeneric { get; set; }

        internal XElement ToXml()
        {
            return new XElement("visual", BindingGeneric?.ToXml());
        }
    }

    public class ToastBindingGeneric
    {
        public ToastGenericAppLogo AppLogoOverride { get; set; }

        public IList<AdaptiveText> Children { get; } = new List<AdaptiveText>();

        internal XElement ToXml()
        {
            var zBinding = new XElement("binding", new XAttribute("template", "ToastGeneric"));
            foreach (var zChild in Children)
            {
                zBinding.Add(zChild.ToXml());
            }

            zBinding.Add(AppLogoOverride?.ToXml());
            return zBinding;
        }
    }

    public enum ToastGenericAppLogoCrop
    {
        Default,
        Circle
    }

    public class ToastGenericAppLogo
    {
        public string Source { get; set; }

        public ToastGenericAppLogoCrop HintCrop { get; set; }

        internal XElement ToXml()
        {
            var zImage = new XElement("image", new XAttribute("placement", "appLogoOverride"),
                new XAttribute("src", Source ?? string.Empty));
            if (HintCrop == ToastGenericAppLogoCrop.Circle)
            {
                zImage.SetAttributeValue("hint-crop", "circle");
            }

            return zImage;
        }
    }

    public class AdaptiveText
    {
        public string Text { get; set; }

        public int? HintMaxLines { get; set; }

        internal XElement ToXml()
        {
            var zText = new XElement("text", Text ?? string.Empty);
            if (HintMaxLines != null)
            {
                zText.SetAttributeValue("hint-maxLines", HintMaxLines);
            }

            return zText;
        }
    }
}
