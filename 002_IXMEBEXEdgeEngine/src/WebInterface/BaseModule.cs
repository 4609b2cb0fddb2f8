/*
 * Builds Nancy content-negotiated responses from a model: JSON clients get the model alone, and
 * HTML clients get it rendered through a named view together with a page title and an optional
 * extra view model. Error responses go through the same path with the "_error" view and the
 * matching HTTP status. The static overloads take the negotiator as a parameter, so they work
 * without a module instance.
 */
using Nancy;
using Nancy.Responses.Negotiation;
using System;
using System.Text.RegularExpressions;

namespace IXMEBEX.Edge.Engine.WebInterface
{
    public abstract class BaseModule : NancyModule
    {
        protected BaseModule() : base() { }

        public Negotiator NegotiatedResponse(dynamic model, string viewName, string pageTitle)
        {
            return NegotiatedResponse(model, null, viewName, pageTitle);
        }

        public Negotiator NegotiatedResponse(dynamic model, dynamic additionalViewModel, string viewName, string pageTitle)
        {
            return NegotiatedResponse(Negotiate, model, additionalViewModel, viewName, pageTitle);
        }

        public static Negotiator NegotiatedResponse(Negotiator negotiator, dynamic model, dynamic additionalViewModel, string viewName, string pageTitle)
        {
            // For HTML, pageTitle, model and additionalViewModel are wrapped in one anonymous
            // object, which the view receives as its model.
            return negotiator
                .WithMediaRangeModel("application/json", () => model)
                .WithMediaRangeModel("text/html", () => new { pageTitle, model, additionalViewModel })
                .WithView(viewName);
        }

        public Negotiator ErrorResponse(HttpStatusCode statusCode, string errorMessage)
        {
            return ErrorResponse(Negotiate, statusCode, errorMessage);
        }

        public static Negotiator ErrorResponse(Negotiator negotiator, HttpStatusCode statusCode, string errorMessage)
        {
            // statusText puts a space before each capital letter that follows a lowercase one, so
            // NotFound becomes "Not Found". The status code is set after negotiation, so both the
            // JSON and the HTML results carry it.
            return NegotiatedResponse(negotiator, new
            {
                error = new
                {
                    statusCode = (int)statusCode,
                    statusText = Regex.Replace(statusCode.ToString(), "(?<=[a-z])[A-Z]", " $0"),
                    errorMessage = errorMessage
                }
            }, null, "_error", "Error").WithStatusCode(statusCode);
        }

    }
}
