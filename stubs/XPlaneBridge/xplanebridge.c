/*
 * Stand-in for the X-Plane bridge (the X-Plane plug-in's window "IManagerReceiver", user32's FindWindow
 * and the native WmCpyDta.dll), which can't be had here. It plays the plug-in's side of the X-Plane
 * backend's frmCommunicator: a running simulator is the scenario file named by FLIGHTSIM_SCENARIO
 * (';'-separated, the first line names the captions, then one line per REQUESTDATA, in X-Plane's own
 * units; past the last line the state stays). Data is posted to the receiver window as WM_COPYDATA
 * through Mono's X11 window messages (a ClientMessage of type _SWF_PostMessageAtom).
 * Build: gcc -shared -fPIC -o libxplanebridge.so xplanebridge.c -lX11
 */
#include <X11/Xlib.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define MAX_TAG 256
#define MAX_DATA 16384
#define MAX_VALUES 128
#define KEPT_MESSAGES 64
#define WM_COPYDATA 0x4A
#define RECEIVER_HANDLE 0x4D52 /* the plug-in's window, as FindWindow answers it */

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static char *names[MAX_VALUES], *values[MAX_VALUES];
static int value_count;
static char **lines;
static int line_count, next_line, loaded;
static char receiver_title[MAX_TAG];
static char messages[KEPT_MESSAGES][MAX_DATA];
static long message_count;
static int message_id = WM_COPYDATA;

static char *trim(char *text)
{
    char *end;
    while (*text == ' ' || *text == '\t') text++;
    end = text + strlen(text);
    while (end > text && (end[-1] == ' ' || end[-1] == '\t' || end[-1] == '\r' || end[-1] == '\n')) *--end = 0;
    return text;
}

/* Loads the scenario anew; 0 when no simulator is running. */
static int load_scenario(void)
{
    const char *path = getenv("FLIGHTSIM_SCENARIO");
    FILE *file;
    char buffer[MAX_DATA];
    while (value_count > 0) { value_count--; free(names[value_count]); free(values[value_count]); }
    while (line_count > 0) free(lines[--line_count]);
    next_line = 0;
    loaded = 0;
    if (path == NULL || *path == 0 || (file = fopen(path, "r")) == NULL) return 0;
    while (fgets(buffer, sizeof buffer, file) != NULL) {
        char *line = trim(buffer);
        if (*line == 0) continue;
        if (value_count == 0) {
            char *name;
            for (name = strtok(line, ";"); name != NULL && value_count < MAX_VALUES; name = strtok(NULL, ";")) {
                names[value_count] = strdup(trim(name));
                values[value_count++] = strdup("");
            }
        } else {
            lines = realloc(lines, sizeof(char *) * (line_count + 1));
            lines[line_count++] = strdup(line);
        }
    }
    fclose(file);
    loaded = value_count > 0;
    return loaded;
}

static void set_value(const char *name, const char *value)
{
    int i;
    for (i = 0; i < value_count && strcmp(names[i], name) != 0; i++);
    if (i == MAX_VALUES) return;
    if (i == value_count) {
        names[value_count] = strdup(name);
        values[value_count++] = strdup("");
    }
    free(values[i]);
    values[i] = strdup(value);
}

static const char *value_of(const char *name)
{
    int i;
    for (i = 0; i < value_count; i++) if (strcmp(names[i], name) == 0) return values[i];
    return "0";
}

static void advance(void)
{
    char *copy, *field, *rest;
    int i = 0;
    if (next_line >= line_count) return;
    copy = strdup(lines[next_line++]);
    for (rest = copy; i < value_count && (field = strsep(&rest, ";")) != NULL; i++) {
        free(values[i]);
        values[i] = strdup(trim(field));
    }
    free(copy);
}

static void append_escaped(char *xml, const char *text)
{
    size_t length = strlen(xml);
    for (; *text && length < MAX_DATA - 8; text++) {
        const char *entity = *text == '<' ? "&lt;" : *text == '>' ? "&gt;" : *text == '&' ? "&amp;" : NULL;
        if (entity) { strcpy(xml + length, entity); length += strlen(entity); }
        else xml[length++] = *text;
    }
    xml[length] = 0;
}

/* The current state as <struttura><Caption>value</Caption>...</struttura>. */
static void write_state(char *xml)
{
    int i;
    strcpy(xml, "<struttura>");
    for (i = 0; i < value_count; i++) {
        if (strlen(xml) + 2 * strlen(names[i]) + strlen(values[i]) * 5 + 32 >= MAX_DATA) break;
        strcat(xml, "<"); strcat(xml, names[i]); strcat(xml, ">");
        append_escaped(xml, values[i]);
        strcat(xml, "</"); strcat(xml, names[i]); strcat(xml, ">");
    }
    strcat(xml, "</struttura>");
}

static Window find_named(Display *display, Window window, const char *title)
{
    Window root, parent, *children = NULL, found = 0;
    unsigned int count, i;
    char *name = NULL;
    if (XFetchName(display, window, &name) && name != NULL) {
        int same = strcmp(name, title) == 0;
        XFree(name);
        if (same) return window;
    }
    if (!XQueryTree(display, window, &root, &parent, &children, &count)) return 0;
    for (i = 0; i < count && !found; i++) found = find_named(display, children[i], title);
    if (children) XFree(children);
    return found;
}

/* Posts WM_COPYDATA with lParam to the receiver: the first child of the window named by its title. */
static int post_copydata(long lparam)
{
    Display *display = XOpenDisplay(NULL);
    Window named, root, parent, *children = NULL;
    unsigned int count = 0;
    XEvent event;
    int posted = 0;
    if (display == NULL) return 0;
    named = find_named(display, DefaultRootWindow(display), receiver_title);
    if (named && XQueryTree(display, named, &root, &parent, &children, &count) && count > 0) {
        memset(&event, 0, sizeof event);
        event.xclient.type = ClientMessage;
        event.xclient.display = display;
        event.xclient.window = children[0];
        event.xclient.message_type = XInternAtom(display, "_SWF_PostMessageAtom", False);
        event.xclient.format = 32;
        event.xclient.data.l[0] = (long)children[0];
        event.xclient.data.l[1] = WM_COPYDATA;
        event.xclient.data.l[2] = 0;
        event.xclient.data.l[3] = lparam;
        posted = XSendEvent(display, children[0], False, NoEventMask, &event) != 0;
        XFlush(display);
    }
    if (children) XFree(children);
    XCloseDisplay(display);
    return posted;
}

/* "Altitude##1000;Latitude##45.5;..." (metres, degrees, knots) moves the simulated aircraft. */
static void set_data(const char *data)
{
    char *copy = strdup(data), *pair, *rest = copy;
    while ((pair = strsep(&rest, ";")) != NULL) {
        char *separator = strstr(pair, "##");
        if (separator == NULL) continue;
        *separator = 0;
        if (strcmp(pair, "Airspeed") == 0) {
            char speed[64];
            snprintf(speed, sizeof speed, "%.6f", atof(separator + 2) / 1.9438444375991821);
            set_value("AirspeedTrue", speed);
            set_value("AirspeedIndicated", separator + 2);
        } else if (strcmp(pair, "Altitude") == 0) {
            /* Altitude 0 puts the aircraft on the ground; any other keeps the ground's elevation. */
            char height[64];
            double ground = atof(value_of("Altitude")) - atof(value_of("AltitudeAboveGround"));
            double altitude = atof(separator + 2);
            snprintf(height, sizeof height, "%.6f", altitude == 0 ? 0 : altitude - ground);
            set_value("AltitudeAboveGround", height);
            snprintf(height, sizeof height, "%.6f", altitude == 0 ? ground : altitude);
            set_value("Altitude", height);
        } else {
            set_value(pair, separator + 2);
        }
    }
    free(copy);
}

int FindWindow(const char *class_name, const char *window_name)
{
    int found;
    pthread_mutex_lock(&lock);
    found = window_name != NULL && strcmp(window_name, "IManagerReceiver") == 0 && load_scenario();
    pthread_mutex_unlock(&lock);
    return found ? RECEIVER_HANDLE : 0;
}

int WmCpyDta_MaxTagLen(void) { return MAX_TAG; }
int WmCpyDta_MaxDataLen(void) { return MAX_DATA; }
void WmCpyDta_SetEncrypt(char c) { (void)c; }
int WmCpyDta_BaseDefaultMsgId(void) { return WM_COPYDATA; }
void WmCpyDta_SetMessageId(int id) { message_id = id; }
int WmCpyDta_GetMessageId(void) { return message_id; }

int WmCpyDta_SendMessage_sTagData(int receiver, int sender, const char *tag, const char *data, float *number)
{
    long id = 0;
    (void)sender; (void)number;
    if (receiver != RECEIVER_HANDLE || tag == NULL) return 0;
    pthread_mutex_lock(&lock);
    if (strcmp(tag, "CONNECT") == 0) {
        snprintf(receiver_title, sizeof receiver_title, "%s", data ? data : "");
    } else if (strcmp(tag, "DISCONNECT") == 0) {
        receiver_title[0] = 0;
    } else if (strcmp(tag, "REQUESTDATA") == 0 && receiver_title[0] && loaded) {
        advance();
        id = ++message_count;
        write_state(messages[id % KEPT_MESSAGES]);
    } else if (strcmp(tag, "SETDATA") == 0 && data && loaded) {
        set_data(data);
    } else if (strcmp(tag, "SETMESSAGE") == 0) {
        fprintf(stderr, "[X-Plane message] %s\n", data ? data : "");
    }
    pthread_mutex_unlock(&lock);
    return id == 0 || post_copydata(id);
}

/* Hands the text posted under lParam to the receiver. */
int WmCpyDta_GetMessage_sTagData(int receiver, int sender, int lparam, char *tag, char *data, float *number)
{
    (void)receiver; (void)sender;
    if (lparam <= 0 || lparam > message_count || message_count - lparam >= KEPT_MESSAGES) return 0;
    pthread_mutex_lock(&lock);
    strcpy(tag, "DATA");
    strcpy(data, messages[lparam % KEPT_MESSAGES]);
    pthread_mutex_unlock(&lock);
    if (number) *number = 0;
    return 1;
}
