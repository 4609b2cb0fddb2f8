// Stand-in for Nancy 1.x: DefaultNancyBootstrapper (module discovery, container, conventions,
// pipelines) and the engine that runs one request through statics, routes, negotiation,
// error pipeline and status-code handlers.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Nancy.Bootstrapper;
using Nancy.Conventions;
using Nancy.ErrorHandling;
using Nancy.Responses;
using Nancy.Responses.Negotiation;
using Nancy.Serialization.JsonNet;
using Nancy.TinyIoc;
using Nancy.ViewEngines;

namespace Nancy.Bootstrapper
{
    public interface INancyBootstrapper : IDisposable
    {
        void Initialise();
        Response HandleRequest(NancyContext context);
    }

    public class AfterPipeline
    {
        internal readonly List<Action<NancyContext>> Items = new List<Action<NancyContext>>();
        public void AddItemToEndOfPipeline(Action<NancyContext> item) => Items.Add(item);
    }

    public class ErrorPipeline
    {
        internal readonly List<Func<NancyContext, Exception, dynamic>> Items = new List<Func<NancyContext, Exception, dynamic>>();
        public void AddItemToEndOfPipeline(Func<NancyContext, Exception, dynamic> item) => Items.Add(item);
    }

    public interface IPipelines
    {
        AfterPipeline AfterRequest { get; }
        ErrorPipeline OnError { get; }
    }

    public class Pipelines : IPipelines
    {
        public AfterPipeline AfterRequest { get; } = new AfterPipeline();
        public ErrorPipeline OnError { get; } = new ErrorPipeline();
    }

    /// <summary>Which serializer, response-processor and view-location types the engine uses.</summary>
    public class NancyInternalConfiguration
    {
        public IList<Type> Serializers { get; set; }
        public IList<Type> ResponseProcessors { get; set; }
        public Type ViewLocationProvider { get; set; }

        public static NancyInternalConfiguration Default => new NancyInternalConfiguration
        {
            Serializers = new List<Type> { typeof(JsonNetSerializer) },
            ResponseProcessors = new List<Type> { typeof(ResponseProcessor), typeof(ViewProcessor), typeof(JsonProcessor) },
            ViewLocationProvider = typeof(ResourceViewLocationProvider),
        };

        public static NancyInternalConfiguration WithOverrides(Action<NancyInternalConfiguration> overrides)
        {
            var config = Default;
            overrides(config);
            return config;
        }
    }

    internal static class AppDomainTypes
    {
        /// <summary>Concrete types assignable to T in the loaded assemblies, this one last.</summary>
        public static List<Type> Find<T>()
        {
            var own = typeof(AppDomainTypes).Assembly;
            return AppDomain.CurrentDomain.GetAssemblies()
                .Where(a => !a.IsDynamic)
                .OrderBy(a => a == own ? 1 : 0)
                .SelectMany(a =>
                {
                    try { return a.GetTypes(); }
                    catch (ReflectionTypeLoadException ex) { return ex.Types.Where(t => t != null).ToArray(); }
                    catch { return new Type[0]; }
                })
                .Where(t => typeof(T).IsAssignableFrom(t) && t.IsClass && !t.IsAbstract && !t.ContainsGenericParameters)
                .ToList();
        }
    }
}

namespace Nancy
{
    public class DefaultNancyBootstrapper : INancyBootstrapper
    {
        private TinyIoCContainer _container;
        private readonly Pipelines _pipelines = new Pipelines();
        private readonly NancyConventions _conventions = new NancyConventions();
        private List<Tuple<Type, Route>> _routes;
        private List<IStatusCodeHandler> _statusCodeHandlers;
        private DefaultResponseNegotiator _negotiator;
        private readonly object _lock = new object();

        protected virtual NancyInternalConfiguration InternalConfiguration => NancyInternalConfiguration.Default;
        protected virtual byte[] FavIcon => null;

        protected virtual void ConfigureApplicationContainer(TinyIoCContainer container) { }
        protected virtual void ConfigureConventions(NancyConventions nancyConventions) { }
        protected virtual void ApplicationStartup(TinyIoCContainer container, IPipelines pipelines) { }

        public void Initialise()
        {
            _container = new TinyIoCContainer();
            ConfigureApplicationContainer(_container);

            var config = InternalConfiguration;

            // serializers: ones found in other assemblies first, then those the configuration keeps
            var serializerTypes = AppDomainTypes.Find<ISerializer>()
                .Where(t => t.Assembly != typeof(ISerializer).Assembly)
                .Concat(config.Serializers ?? new List<Type>())
                .Distinct().ToList();
            if (serializerTypes.Count == 0) serializerTypes.Add(typeof(JsonNetSerializer));
            var serializers = serializerTypes.Select(t => (ISerializer)_container.Construct(t, new HashSet<Type>())).ToArray();
            _container.Register(typeof(IEnumerable<ISerializer>), serializers);

            var locator = (IViewLocationProvider)Activator.CreateInstance(config.ViewLocationProvider);
            var renderer = new DefaultViewRenderer(locator);
            _container.Register(typeof(IViewRenderer), renderer);

            var processors = (config.ResponseProcessors ?? new List<Type>())
                .Select(t => (IResponseProcessor)_container.Construct(t, new HashSet<Type>())).ToArray();
            _container.Register(typeof(IEnumerable<IResponseProcessor>), processors);

            ConfigureConventions(_conventions);
            _container.Register(typeof(AcceptHeaderCoercionConventions), _conventions.AcceptHeaderCoercionConventions);
            _negotiator = new DefaultResponseNegotiator(processors, _conventions.AcceptHeaderCoercionConventions);

            ApplicationStartup(_container, _pipelines);
        }

        private void EnsureModules()
        {
            lock (_lock)
            {
                if (_routes != null) return;
                // build each module once to read its routes; requests get a fresh instance
                _routes = new List<Tuple<Type, Route>>();
                foreach (var type in AppDomainTypes.Find<NancyModule>())
                {
                    var module = (NancyModule)_container.Construct(type, new HashSet<Type>());
                    _routes.AddRange(module.Routes.Select(r => Tuple.Create(type, r)));
                }
                _statusCodeHandlers = AppDomainTypes.Find<IStatusCodeHandler>()
                    .Select(t => (IStatusCodeHandler)_container.Construct(t, new HashSet<Type>())).ToList();
            }
        }

        public Response HandleRequest(NancyContext context)
        {
            EnsureModules();
            try
            {
                context.Response = Dispatch(context);
            }
            catch (Exception ex)
            {
                Response fromPipeline = null;
                foreach (var item in _pipelines.OnError.Items)
                {
                    try { fromPipeline = item(context, ex) as Response; }
                    catch { }
                    if (fromPipeline != null) break;
                }
                context.Response = fromPipeline ?? new Response { StatusCode = HttpStatusCode.InternalServerError };
            }

            var handler = _statusCodeHandlers.FirstOrDefault(h => h.HandlesStatusCode(context.Response.StatusCode, context));
            if (handler != null)
            {
                var status = context.Response.StatusCode;
                try { handler.Handle(status, context); }
                catch { context.Response = new TextResponse(((int)status) + " " + status) { StatusCode = status }; }
            }

            foreach (var item in _pipelines.AfterRequest.Items) item(context);
            return context.Response;
        }

        private Response Dispatch(NancyContext context)
        {
            var path = context.Request.Url.Path;

            var favIcon = path.Equals("/favicon.ico", StringComparison.OrdinalIgnoreCase) ? FavIcon : null;
            if (favIcon != null)
                return new Response { ContentType = "image/vnd.microsoft.icon", Contents = s => s.Write(favIcon, 0, favIcon.Length) };

            foreach (var convention in _conventions.StaticContentsConventions)
            {
                var staticResponse = convention(context, AppDomain.CurrentDomain.BaseDirectory);
                if (staticResponse != null) return staticResponse;
            }

            var segments = path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
            var method = context.Request.Method == "HEAD" ? "GET" : context.Request.Method;
            var candidates = _routes
                .Select(r => new { r.Item1, route = r.Item2, parameters = r.Item2.Match(segments, out int literals), literals })
                .Where(x => x.parameters != null)
                .ToList();
            if (candidates.Count == 0) return HttpStatusCode.NotFound;

            var match = candidates.Where(x => x.route.Method == method).OrderByDescending(x => x.literals).FirstOrDefault();
            if (match == null) return HttpStatusCode.MethodNotAllowed;

            var module = (NancyModule)_container.Construct(match.Item1, new HashSet<Type>());
            var index = module.Routes.ToList().FindIndex(r => r.Method == match.route.Method && r.Path == match.route.Path);
            module.Context = context;
            dynamic result = module.Routes.ElementAt(index).Action(match.parameters);
            return _negotiator.NegotiateResponse(result, context);
        }

        public void Dispose() => _container?.Dispose();
    }
}
