/* Replacement for the native hashcash.dll: hands each call on to Debian's hashcash program. */
#include <spawn.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/wait.h>
#include <unistd.h>

extern char **environ;

/* Runs the program without a shell; its output, newline cut, in malloc'd memory. *failed is set where it
   could not start or did not exit with 0. */
static char *run(char *const argv[], int *failed)
{
    char out[1024];
    size_t len = 0;
    ssize_t got;
    int pipefd[2], status;
    pid_t pid;
    posix_spawn_file_actions_t actions;

    *failed = 1;
    if (pipe(pipefd))
        return NULL;
    posix_spawn_file_actions_init(&actions);
    posix_spawn_file_actions_adddup2(&actions, pipefd[1], 1);
    posix_spawn_file_actions_addclose(&actions, pipefd[0]);
    posix_spawn_file_actions_addclose(&actions, pipefd[1]);
    status = posix_spawnp(&pid, argv[0], &actions, NULL, argv, environ);
    posix_spawn_file_actions_destroy(&actions);
    close(pipefd[1]);
    while (!status && len < sizeof out - 1 && (got = read(pipefd[0], out + len, sizeof out - 1 - len)) > 0)
        len += got;
    close(pipefd[0]);
    if (status || waitpid(pid, &status, 0) < 0)
        return NULL;
    *failed = !WIFEXITED(status) || WEXITSTATUS(status);
    if (len && out[len - 1] == '\n')
        len--;
    out[len] = 0;
    return strdup(out);
}

char *hashcash_version(void)
{
    char *argv[] = {"hashcash", "-V", NULL};
    int failed;

    /* It exits with 3 after printing its version. */
    return run(argv, &failed);
}

short hashcash_mint(int time_now, short time_width, char *resource, short bits, int anon_period, char **stamp,
                    int anon_random, int tries_taken, int ext, short compress, int cb, int user_arg)
{
    char bits_text[8];
    char *argv[] = {"hashcash", "-m", "-q", "-b", bits_text, resource, NULL};
    int failed;

    snprintf(bits_text, sizeof bits_text, "%d", bits);
    *stamp = run(argv, &failed);
    return !failed;
}

void hashcash_free(void *addr)
{
    free(addr);
}
