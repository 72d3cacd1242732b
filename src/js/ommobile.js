// The site's own script: the users that Default.aspx lists, and the actions of its page.
var UserCollection = {
    users: [],
    addUser: function (user) {
        this.users.push(user);
    }
};

var WEBACTION = {
    EncKey: "",
    UserKey: "",

    // Each online user's link "#chat-window-N?index=N" opens a chat window for the N-th user
    // added to UserCollection; a message typed there goes out as a chat (type 0).
    init: function () {
        $("a[href^='#chat-window-']").click(function (event) {
            event.preventDefault();
            var href = this.getAttribute("href"),
                name = href.split("?")[0].substring(1),
                user = UserCollection.users[parseInt(href.split("index=")[1], 10) - 1],
                win = $("#" + name);
            if (win.length === 0) {
                win = $("<div class='chat-window ui-body ui-body-a'><h3></h3><div class='chat-log'></div>" +
                    "<input type='text' class='chat-text' /><button class='chat-send'>Send</button>" +
                    "<button class='chat-close'>Close</button></div>").attr("id", name);
                win.find("h3").text(user.DisplayName);
                win.find(".chat-send").click(function () {
                    var text = win.find(".chat-text").val();
                    if (!text) return;
                    $.post("SendMessage.aspx", { type: 0, sessionkey: WEBACTION.EncKey, touser: user.UserKey, message: text });
                    win.find(".chat-log").append($("<p></p>").text(text));
                    win.find(".chat-text").val("");
                });
                win.find(".chat-close").click(function () {
                    win.hide();
                });
                $("#OM [data-role='content']").prepend(win);
            }
            win.show();
        });
    },

    // A divider shows or hides the rows of its group.
    hideGroup: function (li) {
        var hide = $(li).attr("ishide") !== "true";
        $(li).attr("ishide", hide ? "true" : "false");
        $(li).siblings("li").filter(function () {
            return $(this).attr("usergroupname") === $(li).attr("gcname");
        }).toggle(!hide);
    },

    // An offline user gets an offline message (type 9).
    openOffWindow: function (userkey) {
        var text = window.prompt("Offline message");
        if (text) {
            $.post("SendMessage.aspx", { type: 9, tousers: userkey, m: text, sessionkey: WEBACTION.EncKey });
        }
    }
};
