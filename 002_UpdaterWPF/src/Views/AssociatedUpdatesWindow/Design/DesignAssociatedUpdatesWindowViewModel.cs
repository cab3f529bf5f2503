using System.Collections.Generic;
using System.Dynamic;
using HexagonUpdater.Models;

namespace Updater.WPF.Views.AssociatedUpdatesWindow.Design
{
    using Models;

    public class DesignAssociatedUpdatesWindowViewModel : AssociatedUpdatesWindowViewModel
    {
        public DesignAssociatedUpdatesWindowViewModel()
        {
            // ExpandoObject lets a Files member be attached at runtime without declaring a type.
            dynamic OPT = new ExpandoObject();
            dynamic REQ = new ExpandoObject();

            OPT.Files = new List<PreReqFile>()
            {
                new PreReqFile()
                {
                    Name = "Test1",
                    Version = "1.1.1.1"
                },
                new PreReqFile()
                {
                    Name = "Test2",
                    Version = "1.1.1.1"
                },
                new PreReqFile()
                {
                    Name = "Test3",
                    Version = "1.1.1.1"
                },
            };

            REQ.Files = new List<PreReqFile>()
            {
                new PreReqFile()
                {
                    Name = "RTest1",
                    Version = "1.1.1.1"
                },
                new PreReqFile()
                {
                    Name = "RTest2",
                    Version = "1.1.1.1"
                },
                new PreReqFile()
                {
                    Name = "RTest3",
                    Version = "1.1.1.1"
                },
            };

            // Only DownloadInfo is set here; other package members keep their defaults.
            this.Package = new AppPackage()
            {
                DownloadInfo = new Models.DownloadInfo()
                {
                    ObjectProperties = new Dictionary<string, object>
                    {
                        {"PrerequisiteOptional", OPT},
                        {"PrerequisiteRequired", REQ}
                    }
                }
            };
        }
    }
}
