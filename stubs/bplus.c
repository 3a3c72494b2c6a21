/*
 * Stand-in for bplus.dw6, the BASIC interpreter's native library, which is not in this
 * repository. The SYSTEM widget asks it for the runtime ID of each widget it creates and tells it
 * which SYSTEM widget takes that widget's events. The .config file beside WSystemWidget.widget.dll
 * maps "bplus.dw6" to this library.
 */
#include <stdint.h>

#define MAX_WIDGETS 32767

static short last_id;
static short event_owner[MAX_WIDGETS + 1];

/* A new runtime ID for each widget, counting from 1; 0 once all IDs are used. */
short BPWSysCreateWidget(char *name, short parent) {
    if (last_id == MAX_WIDGETS) return 0;
    return ++last_id;
}

/* Records that the SYSTEM widget sys_id takes the events of widget_id; 0 on success. */
int32_t BPWSysSetEvents(short sys_id, short widget_id) {
    if (widget_id <= 0 || widget_id > last_id) return -1;
    event_owner[widget_id] = sys_id;
    return 0;
}
