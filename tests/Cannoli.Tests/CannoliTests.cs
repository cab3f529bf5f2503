using System.Collections.Generic;
using System.Threading.Tasks;
using Cannoli.Services.Services;
using Cannoli.v5_0;
using Cannoli.v5_0.Base.ViewModels.Dynamic;
using Cannoli.v5_0.Commands;
using Cannoli.v5_0.Interfaces;
using Microsoft.Practices.Unity;
using Xunit;

namespace Cannoli.Tests
{
    public class CannoliTests
    {
        private enum Events { Shown }

        private class TestViewModel : DynamicViewModelBase
        {
            public bool IsBusy { get => Get<bool>(); set => LastSetChanged = Set(value); }
            public bool LastSetChanged;
        }

        [Fact]
        public async Task MessageSentThroughViewModelMediatorReachesSubscriberResolvedFromIoC()
        {
            var container = new UnityContainer();
            container.RegisterInstance(DynamicViewModelBase.Mediator);
            IoC.Current = new IoC(container);

            var received = new List<object>();
            IoC.Current.Container.GetInstance<IMediator>().Register<string>("IoCTest.Status", received.Add);

            await DynamicViewModelBase.Mediator.NotifyColleagues("IoCTest.Status", false);

            Assert.Equal(new object[] { false }, received);
            Assert.Same(DynamicViewModelBase.Mediator, IoC.Current.Container.GetInstance(typeof(IMediator)));
        }

        [Fact]
        public void MediatorDeliversOnlyToEqualKeysAndTriggerPassesNull()
        {
            var mediator = DynamicViewModelBase.Mediator;
            var byEnum = new List<object>();
            var byString = new List<object>();
            mediator.Register(Events.Shown, byEnum.Add);
            mediator.Register("Shown", byString.Add);
            mediator.Register("Shown", byString.Add);

            mediator.TriggerColleagues(Events.Shown);
            mediator.NotifyColleagues("Shown", 3);
            mediator.NotifyColleagues("Unregistered", 1);

            Assert.Equal(new object[] { null }, byEnum);
            Assert.Equal(new object[] { 3, 3 }, byString);
        }

        [Fact]
        public void SetReportsChangeAndRaisesPropertyChangedOnlyWhenValueDiffers()
        {
            var viewModel = new TestViewModel();
            var raised = new List<string>();
            viewModel.PropertyChanged += (i_Sender, i_E) => raised.Add(i_E.PropertyName);

            viewModel.IsBusy = false;
            Assert.False(viewModel.LastSetChanged);

            viewModel.IsBusy = true;
            Assert.True(viewModel.LastSetChanged);
            Assert.True(viewModel.IsBusy);

            viewModel.IsBusy = true;
            Assert.False(viewModel.LastSetChanged);
            Assert.Equal(new[] { nameof(TestViewModel.IsBusy) }, raised);
        }

        [Fact]
        public void RelayCommandCastsParameterAndAsksItsPredicate()
        {
            // CanExecuteChanged is left out: it joins WPF's CommandManager, which Mono lacks.
            string executed = null;
            var command = new RelayCommand<string>(i_S => executed = i_S, i_S => i_S == "ok");

            Assert.True(command.CanExecute("ok"));
            Assert.False(command.CanExecute("no"));
            command.Execute("ok");

            Assert.Equal("ok", executed);

            var enabled = false;
            var plain = new RelayCommand(() => { }, () => enabled);
            Assert.False(plain.CanExecute(null));
            enabled = true;
            Assert.True(plain.CanExecute(null));
        }

        [Fact]
        public void UnknownOrEmptyLanguageCodeFallsBackToEnglish()
        {
            Assert.Equal("de", LanguageService.GetValidLanguage("de").CultureInfo.Name);
            Assert.Equal("en", LanguageService.GetValidLanguage("not-a-culture").CultureInfo.Name);
            Assert.Equal("en", LanguageService.GetValidLanguage("").CultureInfo.Name);
        }
    }
}
