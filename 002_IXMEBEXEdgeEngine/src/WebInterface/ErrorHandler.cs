/*
 * Nancy status-code handler that replaces the response for 404, 500, 401 and 403 with a
 * content-negotiated error page built by BaseModule.ErrorResponse. Nancy calls HandlesStatusCode
 * first and calls Handle only when it returns true. Handle then negotiates that page using the
 * injected response processors and Accept-header coercion conventions.
 */
using System.Collections.Generic;
using Nancy;
using Nancy.Conventions;
using Nancy.ErrorHandling;
using Nancy.Responses.Negotiation;
using Nancy.ViewEngines;

namespace IXMEBEX.Edge.Engine.WebInterface
{
	public class ErrorHandler : IStatusCodeHandler
	{
		private readonly IViewRenderer _viewRenderer;
		private readonly IEnumerable<IResponseProcessor> _processors;
		private readonly AcceptHeaderCoercionConventions _coercionConventions;

		public ErrorHandler(IViewRenderer viewRenderer, IEnumerable<IResponseProcessor> processors, AcceptHeaderCoercionConventions coercionConventions)
		{
			this._viewRenderer = viewRenderer;
			this._processors = processors;
			this._coercionConventions = coercionConventions;
		}

		public bool HandlesStatusCode(HttpStatusCode statusCode, NancyContext context)
		{
			return (statusCode == HttpStatusCode.NotFound) || (statusCode == HttpStatusCode.InternalServerError) || (statusCode == HttpStatusCode.Unauthorized) || (statusCode == HttpStatusCode.Forbidden);
		}

		public void Handle(HttpStatusCode statusCode, NancyContext context)
		{
			// No module is running at this point, so a new Negotiator is built over the current
			// context. Only the status code is passed on, with a null message.
			context.Response = new DefaultResponseNegotiator(
				this._processors,
				this._coercionConventions
			).NegotiateResponse(BaseModule.ErrorResponse(new Negotiator(context), statusCode, null), context);
		}
	}
}
