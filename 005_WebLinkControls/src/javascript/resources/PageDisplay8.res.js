// Page changes of the document viewer (DocView9, DocViewM), on the jQuery that WebLinkControls embeds.

// Publish/subscribe as the viewer's controls call it: $.subscribe(topic, object, methodName) has every later
// $.publish(topic, publisherName, data) call object[methodName](publisherName, data).
(function ($) {
    var subscribers = {};

    $.subscribe = function (topic, subscriber, methodName) {
        (subscribers[topic] = subscribers[topic] || []).push({ subscriber: subscriber, methodName: methodName });
    };

    $.publish = function (topic, publisherName, data) {
        $.each(subscribers[topic] || [], function (i, s) {
            s.subscriber[s.methodName](publisherName, data);
        });
    };
})(jQuery);

// Shows the page that "PageChange" names in one page display (ImageDisplay8, TextDisplay): pageUrl is the URL of the
// display's content with {0} for the page number. An image takes it as its source; any other element takes the HTML
// it answers in place of its content (its style sheet stays).
function PageDisplay8(elementId, pageUrl) {
    this.OnPageChange = function (publisherName, data) {
        var element = $("#" + elementId);
        var url = pageUrl.replace("{0}", data.newPage);
        if (element.is("img")) {
            element.attr("src", url);
        } else {
            $.get(url, function (html) {
                element.contents().not("style").remove();
                element.append(html);
            }, "html");
        }
    };
    $.subscribe("PageChange", this, "OnPageChange");
}
