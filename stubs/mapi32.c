/* Stand-in for the default mail program's Simple MAPI (mapi32.dll). MAPISendMail writes what the
 * review window of MAPI_DIALOG would show, to standard output or appended to the file that
 * MAPI32_OUT names. The structs follow MapiMessage, MapiRecipDesc and MapiFileDesc in Mapi.vb. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>

#define MAPI_DIALOG 0x8
#define SUCCESS_SUCCESS 0
#define MAPI_E_ATTACHMENT_NOT_FOUND 11

typedef struct {
    uint32_t reserved;
    uint32_t recipClass;
    char *name;
    char *address;
    uint32_t eIDSize;
    void *entryID;
} MapiRecipDesc;

typedef struct {
    uint32_t reserved;
    uint32_t flags;
    uint32_t position;
    char *path;
    char *name;
    void *type;
} MapiFileDesc;

typedef struct {
    uint32_t reserved;
    char *subject;
    char *noteText;
    char *messageType;
    char *dateReceived;
    char *conversationID;
    uint32_t flags;
    void *originator;
    uint32_t recipCount;
    MapiRecipDesc *recips;
    uint32_t fileCount;
    MapiFileDesc *files;
} MapiMessage;

static const char *text(const char *s)
{
    return s ? s : "";
}

uint32_t MAPISendMail(uintptr_t session, uintptr_t uiParam, MapiMessage *message, uint32_t flags,
                      uint32_t reserved)
{
    static const char *classes[] = {"From", "To", "Cc", "Bcc"};

    for (uint32_t i = 0; i < message->fileCount; i++) {
        FILE *f = fopen(text(message->files[i].path), "rb");
        if (!f)
            return MAPI_E_ATTACHMENT_NOT_FOUND;
        fclose(f);
    }
    if (!(flags & MAPI_DIALOG))
        return SUCCESS_SUCCESS; /* no review window to show */

    const char *outName = getenv("MAPI32_OUT");
    FILE *out = outName ? fopen(outName, "a") : stdout;
    for (uint32_t i = 0; i < message->recipCount; i++) {
        MapiRecipDesc *r = &message->recips[i];
        fprintf(out, "%s: %s <%s>\n", r->recipClass < 4 ? classes[r->recipClass] : "?",
                text(r->name), text(r->address));
    }
    fprintf(out, "Subject: %s\n", text(message->subject));
    for (uint32_t i = 0; i < message->fileCount; i++)
        fprintf(out, "Attachment: %s (%s)\n", text(message->files[i].name),
                text(message->files[i].path));
    fprintf(out, "\n%s\n", text(message->noteText));
    if (out == stdout)
        fflush(out);
    else
        fclose(out);
    return SUCCESS_SUCCESS;
}
