/* Stand-in for MAPI32.DLL, the mail client: MAPISendMail, which modMain.MailTo calls. It writes the
   message it is given as a plain .eml file into the folder that the environment variable
   MAPI_OUTBOX names. No MAPI_OUTBOX, or a folder it can't write, means no mail client.
   Built as MAPI32.DLL, an ELF shared object under that name, beside HaspUpd.exe. */
#include <stdio.h>
#include <stdlib.h>
#include <unistd.h>
#include "common.h"

#define SUCCESS_SUCCESS 0
#define MAPI_E_FAILURE 2
#define MAPI_E_ATTACHMENT_NOT_FOUND 11

/* The structures as modMain lays them out, field for field. */
typedef struct {
    int reserved, recipClass;
    char *name, *address;
    int eIDSize;
    void *entryID;
} MapiRecipDesc;

typedef struct {
    int reserved, flags, position;
    char *path, *name;
    void *type;
} MapiFileDesc;

typedef struct {
    int reserved;
    char *subject, *noteText, *messageType, *dateReceived, *conversationID;
    int flags;
    void *originator;
    int recipCount;
    MapiRecipDesc *recips;
    int fileCount;
    MapiFileDesc *files;
} MapiMessage;

#define BOUNDARY "=_outbox_boundary"

static void base64(FILE *out, FILE *in)
{
    static const char digits[] = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/";
    unsigned char b[3];
    size_t n, column = 0;

    while ((n = fread(b, 1, 3, in)) > 0) {
        if (n < 3)
            b[2] = 0;
        if (n < 2)
            b[1] = 0;
        fputc(digits[b[0] >> 2], out);
        fputc(digits[(b[0] & 3) << 4 | b[1] >> 4], out);
        fputc(n > 1 ? digits[(b[1] & 15) << 2 | b[2] >> 6] : '=', out);
        fputc(n > 2 ? digits[b[2] & 63] : '=', out);
        if ((column += 4) == 76) {
            fputs("\r\n", out);
            column = 0;
        }
    }
    if (column)
        fputs("\r\n", out);
}

unsigned long MAPISendMail(void *session, void *hwnd, MapiMessage *message, unsigned long flags,
                           unsigned long reserved)
{
    const char *outbox = getenv("MAPI_OUTBOX");
    char eml[4096], path[4096];
    FILE *out = NULL, *attachment;
    int i, fd;

    (void)session; (void)hwnd; (void)flags; (void)reserved;
    if (outbox && *outbox) {
        snprintf(eml, sizeof eml, "%s/mail-XXXXXX.eml", outbox);
        fd = mkstemps(eml, 4);
        if (fd >= 0)
            out = fdopen(fd, "w");
    }
    if (!out)
        return MAPI_E_FAILURE;
    for (i = 0; i < message->recipCount; i++)
        fprintf(out, "To: %s\r\n", message->recips[i].address ? message->recips[i].address : message->recips[i].name);
    fprintf(out, "Subject: %s\r\nMIME-Version: 1.0\r\n"
            "Content-Type: multipart/mixed; boundary=\"" BOUNDARY "\"\r\n\r\n"
            "--" BOUNDARY "\r\nContent-Type: text/plain; charset=utf-8\r\n\r\n%s\r\n",
            message->subject, message->noteText);
    for (i = 0; i < message->fileCount; i++) {
        unix_path(path, message->files[i].path, sizeof path);
        attachment = fopen(path, "rb");
        if (!attachment) {
            fclose(out);
            unlink(eml);
            return MAPI_E_ATTACHMENT_NOT_FOUND;
        }
        fprintf(out, "--" BOUNDARY "\r\nContent-Type: application/octet-stream; name=\"%s\"\r\n"
                "Content-Disposition: attachment; filename=\"%s\"\r\nContent-Transfer-Encoding: base64\r\n\r\n",
                message->files[i].name, message->files[i].name);
        base64(out, attachment);
        fclose(attachment);
    }
    fprintf(out, "--" BOUNDARY "--\r\n");
    return fclose(out) == 0 ? SUCCESS_SUCCESS : MAPI_E_FAILURE;
}
