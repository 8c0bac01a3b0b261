// Stand-in for Microsoft.Practices.Unity (not served): the container members ServiceLocator calls,
// handed on to the served Unity 5 container.
using System;
using Unity;

namespace Microsoft.Practices.Unity
{
    public interface IUnityContainer
    {
        T Resolve<T>();
        void RegisterType(Type from, Type to);
    }

    public class UnityContainer : IUnityContainer
    {
        private readonly global::Unity.IUnityContainer container = new global::Unity.UnityContainer();

        public T Resolve<T>()
        {
            return container.Resolve<T>();
        }

        public void RegisterType(Type from, Type to)
        {
            container.RegisterType(from, to);
        }
    }
}
