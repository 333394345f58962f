/*
 * Produces the design-time HTML for a text display control: a fixed sample passage, set out line
 * by line, inside a div of class TextDisplayDiv. GetDesignTimeHtml builds the opening div itself
 * and makes it scroll only when the control has both a height and a width. It then appends the
 * passage from RenderBody and the base class's close tag.
 */
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

namespace WebLinkControls
{
    /// <summary>
    /// A design-time class for the control to set a default stylistic setting for the text displayed.
    /// </summary>
    public sealed class TextDisplayDesigner : ScrollDesigner
    {
        /// <summary>
        /// Render the Inner Text of the control.
        /// </summary>
        /// <returns></returns>
        private string RenderBody()
        {
            // Each line is wrapped in nobr so the designer cannot rewrap it, and a br ends it, so
            // the preview keeps the line breaks of the sample page. Empty nobr pairs give blank
            // lines, and quotes in the text are written as &quot; entities. The last line has no
            // br, so no blank line trails the passage.
            string HTML="<nobr></nobr><br>"+
                        "<nobr>Transportation in the</nobr><br>"+
                        "<nobr>Philippines</nobr><br>"+
                        "<nobr></nobr><br>"+
                        "<nobr>The motto for transportation in the Philippines</nobr><br>"+
                        "<nobr>appears to be &quot;There's always room for one</nobr><br>"+
                        "<nobr>more.&quot; I have seen three people riding on a</nobr><br>"+
                        "<nobr>bicycle, five on a motorcycle, ten on a &quot;tricycle&quot;</nobr><br>"+
                        "<nobr>or motorcycle with sidecar, and about 45 on a</nobr><br>"+
                        "<nobr>jeepney that I was on.</nobr><br>"+
                        "<nobr></nobr><br>"+
                        "<nobr>For someone as tall as me carrying my home</nobr><br>"+
                        "<nobr>on my back, it means that transportation is not</nobr><br>"+
                        "<nobr>something I take, it is something I endure. But,</nobr><br>"+
                        "<nobr>they get me from place to place, and they are</nobr><br>"+
                        "<nobr>very cheap.</nobr><br>"+
                        "<nobr></nobr><br>"+
                        "<nobr></nobr><br>"+
                        "<nobr>:J e.erne.y (onl~ halt' the..</nobr><br>"+
                        "<nobr></nobr><br>"+
                        "<nobr>pl).sse~3f'r, I)r~ show0</nobr><br>"+
                        "<nobr></nobr><br>"+
                        "<nobr>The most famous, or perhaps infamous form of</nobr><br>"+
                        "<nobr>transportation in the Philippines is the jeepney.</nobr><br>"+
                        "<nobr>My lonely planet guide describes it as thus:</nobr><br>"+
                        "<nobr></nobr><br>"+
                        "<nobr>Jeepneys</nobr><br>"+
                        "<nobr></nobr><br>"+
                        "<nobr>The true Filipino local transport is the jeepney.</nobr><br>"+
                        "<nobr>The recipe for a jeepney is: take on ex-US-</nobr><br>"+
                        "<nobr>Army jeep, put two benches in the back with</nobr><br>"+
                        "<nobr>enough space for about 12 people, paint it</nobr><br>"+
                        "<nobr>every colour of the rainbow, add tassels,</nobr><br>"+
                        "<nobr>badges, horn, lights, aerials, about a dozen</nobr><br>"+
                        "<nobr>rearview mirrors, a tape deck with a selection</nobr><br>"+
                        "<nobr>of Filipino rock music, a chrome horse (or</nobr><br>"+
                        "<nobr>better a whole herd of them) and anything you</nobr><br>"+
                        "<nobr>can think of. Then stuff 20 passengers on</nobr><br>"+
                        "<nobr>those benches for 12, add four more in front</nobr><br>"+
                        "<nobr>and drive like a maniac. But they're cheap and</nobr><br>"+
                        "<nobr>you'll find them in cities and doing shorter runs</nobr><br>"+
                        "<nobr>between centres.</nobr><br>"+
                        "<nobr></nobr><br>"+
                        "<nobr>The only difference between this description</nobr><br>"+
                        "<nobr>and what I've seen is that the jeepneys are now</nobr><br>"+
                        "<nobr>locally made (with 4-cyclinder diesel engines)</nobr><br>"+
                        "<nobr></nobr><br>"+
                        "<nobr>are little longer (with bench space for about 14</nobr><br>"+
                        "<nobr>people) and are usually shiny chrome with day-</nobr><br>"+
                        "<nobr>glo trim and detailing.</nobr><br>"+
                        "<nobr></nobr><br>"+
                        "<nobr>Here's my attempt at describing a ride on a</nobr><br>"+
                        "<nobr>jeepney: There's two benches in back. The</nobr><br>"+
                        "<nobr>ride starts out OK, without too many people.</nobr><br>"+
                        "<nobr>But at every stop, more and more get on, until</nobr><br>"+
                        "<nobr>it's packed. But there always room for more.</nobr><br>"+
                        "<nobr>The fare collector puts a board across the</nobr><br>"+
                        "<nobr>back, and two ladies sit on it, with a girl on one</nobr><br>"+
                        "<nobr>lady's lap. My long legs grow achy and my butt</nobr><br>"+
                        "<nobr>gets painfully sore. My pocket knife digs into</nobr><br>"+
                        "<nobr>my thigh, and my daypack creates a pool of</nobr><br>"+
                        "<nobr>sweat on my lap. I can't really change position</nobr><br>"+
                        "<nobr>because it's too packed to move. Alii can do</nobr><br>"+
                        "<nobr>is shift my weight from</nobr><br>"+
                        "<nobr>the back of my butt</nobr><br>"+
                        "<nobr>bones to the front. My</nobr><br>"+
                        "<nobr>arm hangs from the</nobr><br>"+
                        "<nobr>handrail overhead and</nobr><br>"+
                        "<nobr>not only helps me from</nobr><br>"+
                        "<nobr>getting thrown around</nobr><br>"+
                        "<nobr>when the jeepney turns tri cy~le</nobr><br>"+
                        "<nobr>or brakes, I can also</nobr><br>"+
                        "<nobr>use it to take some weight off my sore bottom,</nobr><br>"+
                        "<nobr>and maybe develop big biceps in the process.</nobr><br>"+
                        "<nobr>Sadly, all that every happens is that my fingers</nobr><br>"+
                        "<nobr>just start to ache also. Occasionally, my head</nobr><br>"+
                        "<nobr>bumps into the roof or the railing, so I need to</nobr><br>"+
                        "<nobr>crouch as I sit. This makes my back sore, so I</nobr><br>"+
                        "<nobr>try to straighten up every once in a while. But</nobr><br>"+
                        "<nobr>somehow the driver always notices this and</nobr><br>"+
                        "<nobr>aims for a big pothole when I do this as to</nobr><br>"+
                        "<nobr>provide entertainment for the other passengers.</nobr><br>"+
                        "<nobr>Actually, I just made that part up. I think I have</nobr><br>"+
                        "<nobr>a sixth sense that predicts potholes and makes</nobr><br>"+
                        "<nobr>me sit straight up seconds before we hit them.</nobr><br>"+
                        "<nobr>At any rate, me head bumps the roof every few</nobr><br>"+
                        "<nobr>minutes. It doesn't really hurt, it's just that it's</nobr><br>"+
                        "<nobr>one more annoying thing.</nobr><br>"+
                        "<nobr></nobr><br>"+
                        "<nobr>But before you think that alii can do is gripe</nobr><br>"+
                        "<nobr>about transportation, there is one good thing I</nobr><br>"+
                        "<nobr>can say about it. It is cheap. In the city, a</nobr><br>"+
                        "<nobr>jeepney costs P1.50 (US$0.06). Traveling</nobr><br>"+
                        "<nobr>between cities is around P25 (US$1) for every</nobr><br>"+
                        "<nobr>hour of travel. So at least the price is right.</nobr><br>"+
                        "<nobr>Besides, if I really didn't like it, I would take the</nobr><br>"+
                        "<nobr>air-conditioned buses, which costs the same as</nobr><br>"+
                        "<nobr>a bus in the US. So I can't complain.</nobr><br>"+
                        "<nobr></nobr><br>"+
                        "<nobr></nobr><br>"+
                        "<nobr>Reprinted with permission from NICE PLACES TO LIVE!, @ 1995 Jordan Pell</nobr><br>"+
                        "<nobr></nobr>";

                        // The string is a constant that does not depend on the component, so every
                        // control using this designer previews the same text.
                        return HTML;
        }

        /// <summary>
        /// Gets the HTML that depicts the control in the designer environment.
        /// </summary>
        /// <returns></returns>
        public override string GetDesignTimeHtml()
        {
            // The explicit cast throws InvalidCastException if the designed component is not a
            // WebControl, so this designer only fits WebControl-derived controls.
            WebControl TextControl = (WebControl)this.Component;
            // The style attribute is left open here and is closed at the end of the method whether
            // or not any style is added.
            string StyleString = "<div class=TextDisplayDiv style=\"";
            // Both sizes must be set; with only one, or with none, the div gets an empty style
            // attribute and no scrolling.
            if (!TextControl.Height.IsEmpty)
            {
                if (! TextControl.Width.IsEmpty)
                {
                    // Unit.ToString gives the value with its unit. For example, Height 300px and
                    // Width 200px give overflow:auto;height:300px;width:200px;, so text beyond
                    // that box scrolls instead of stretching the preview.
                    StyleString = StyleString + "overflow:auto;" +
                    "height:" + TextControl.Height.ToString() + ";" +
                    "width:" + TextControl.Width.ToString() + ";";
                }
            }
            // Closes the style attribute and the opening tag; with no sizes the result is <div
            // class=TextDisplayDiv style="">.
            StyleString += "\">";
            // The hand-built opening div takes the place of the RenderOpenTag used by the other
            // designers, and RenderCloseTag from the base class ends the markup.
            return StyleString + RenderBody() + RenderCloseTag();
        }
    }
}
